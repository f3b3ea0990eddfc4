/* Stand-in for the Windows DLL kernel32: the INI functions that ComINI calls
   (GetPrivateProfileStringA, GetPrivateProfileSectionA), read from a plain INI file.
   Built as libkernel32.so beside the assemblies, where Mono finds it. */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

static FILE *open_ini(const char *file)
{
    char path[4096];
    size_t i;
    strncpy(path, file ? file : "", sizeof path - 1);
    path[sizeof path - 1] = 0;
    for (i = 0; path[i]; i++) if (path[i] == '\\') path[i] = '/';
    return fopen(path, "r");
}

/* Calls f(key, value) for each entry of the section; stops when f returns nonzero. */
static int each_entry(const char *section, const char *file, int (*f)(char *, char *, void *), void *data)
{
    char line[4096];
    int in = 0, found = 0;
    FILE *fp = open_ini(file);
    if (!fp) return 0;
    while (fgets(line, sizeof line, fp)) {
        char *l = trim(line), *eq;
        if (*l == ';' || *l == 0) continue;
        if (*l == '[') {
            char *end = strchr(l, ']');
            if (end) *end = 0;
            in = strcasecmp(trim(l + 1), section) == 0;
            found |= in;
            continue;
        }
        if (!in || !(eq = strchr(l, '='))) continue;
        *eq = 0;
        if (f(trim(l), trim(eq + 1), data)) break;
    }
    fclose(fp);
    return found;
}

struct lookup { const char *key; const char *value; char copy[4096]; };

static int find_key(char *key, char *value, void *data)
{
    struct lookup *s = data;
    size_t n = strlen(value);
    if (strcasecmp(key, s->key)) return 0;
    if (n >= 2 && (value[0] == '"' || value[0] == '\'') && value[n - 1] == value[0]) {
        value[n - 1] = 0;
        value++;
    }
    strncpy(s->copy, value, sizeof s->copy - 1);
    s->copy[sizeof s->copy - 1] = 0;
    s->value = s->copy;
    return 1;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def, char *buf, int size, const char *file)
{
    struct lookup s;
    const char *v;
    int n;
    if (size <= 0) return 0;
    s.key = key; s.value = NULL;
    each_entry(section, file, find_key, &s);
    v = s.value ? s.value : (def ? def : "");
    n = (int)strlen(v);
    if (n > size - 1) n = size - 1;
    memcpy(buf, v, n);
    buf[n] = 0;
    return n;
}

struct section { char *buf; int size; int used; };

static int add_entry(char *key, char *value, void *data)
{
    struct section *s = data;
    int n = snprintf(NULL, 0, "%s=%s", key, value);
    if (s->used + n + 2 > s->size) return 1;
    sprintf(s->buf + s->used, "%s=%s", key, value);
    s->used += n + 1;
    return 0;
}

int GetPrivateProfileSectionA(const char *section, char *buf, int size, const char *file)
{
    struct section s = { buf, size, 0 };
    if (size < 2) return 0;
    each_entry(section, file, add_entry, &s);
    buf[s.used] = 0;
    if (s.used == 0) buf[1] = 0;
    return s.used;
}
