#!/usr/bin/env bash
# Builds the whole suite, starts the stand-ins, runs every test project under Mono,
# ends with "N passed, N failed".
cd "$(dirname "$0")" || exit 2
dotnet build Suite.sln -nologo -v q || exit 1
. stubs/env.sh
demarrer_sqlserver || exit 1
export SUITE_RUN=$PWD/run
export MAIL_LOG=$PWD/run/mail.log
demarrer_mail "$MAIL_LOG" || exit 1
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe
passed=0; failed=0
for dll in */tests/bin/Debug/net48/*.Tests.dll; do
  xml=$(mktemp)
  # 002 writes into its window's log pane: its tests get a display; the others none, so that a
  # message box fails at once instead of waiting.
  case "$dll" in
    002_*) xvfb-run -a mono "$runner" "$dll" -noshadow -xml "$xml" ;;
    *) env -u DISPLAY mono "$runner" "$dll" -noshadow -xml "$xml" ;;
  esac
  read -r p f < <(python3 -c 'import sys,xml.etree.ElementTree as E; a=E.parse(sys.argv[1]).getroot().find("assembly"); print(a.get("passed"), int(a.get("failed"))+int(a.get("errors")))' "$xml" 2>/dev/null || echo "0 1")
  passed=$((passed + p)); failed=$((failed + f)); rm -f "$xml"
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
