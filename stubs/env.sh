# Sourced by start.sh and test.sh: settings, host names, database files and the stand-ins.
export MONO_IOMAP=all LANG=fr_FR.UTF-8
mkdir -p run
PIDS=""
grep -q "sql-server.example" /etc/hosts || echo "127.0.0.1 sql-server.example mail-server.example" >> /etc/hosts

# The SQL Server stand-in reaches the Oracle stand-in's folder as SS_HABICOPY and SS_TELRIRIA.
# creer_base FILE SCHEMA.sql...: creates the SQLite file from the schemas when missing.
creer_base() {
  [ -f "$1" ] && return
  mkdir -p "$(dirname "$1")"; cat "${@:2}" | sqlite3 "$1"
}

attendre_port() {
  for _ in $(seq 100); do (echo > "/dev/tcp/127.0.0.1/$1") 2>/dev/null && return; sleep 0.2; done
  echo "port $1 not open" >&2; return 1
}

demarrer_sqlserver() {
  creer_base run/sqlserver/Pilotage.db 004_AffaireannulADV2/src/sql/Pilotage.sql 001_ENGINEETL/src/sql/Parametres.sql
  for f in stubs/SqlServer/cosmos/*.sql; do creer_base "run/cosmos/$(basename "$f" .sql).db" "$f"; done
  creer_oracle
  creer_base run/sqlserver/Extract_CH.db 004_AffaireannulADV2/src/sql/Extract_CH.sql
  mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe > run/sqlserver.log 2>&1 &
  PIDS="$PIDS $!"; attendre_port 1433
}

# The Oracle stand-in's folder: one SQLite file per schema.
creer_oracle() {
  for f in stubs/Oracle.DataAccess/schema/*.sql; do creer_base "run/oracle/$(basename "$f" .sql).db" "$f"; done
}

# fenetre PROGRAM...: runs a window program, under xvfb-run when there is no display.
fenetre() {
  if [ -n "$DISPLAY" ]; then mono "$@"; else xvfb-run -a mono "$@"; fi
}

# demarrer_mail [FILE]: the mail stand-in prints each message (to FILE when given).
demarrer_mail() {
  /usr/bin/python3 -u -m aiosmtpd -n -l 127.0.0.1:587 > "${1:-/dev/stdout}" 2>&1 &
  PIDS="$PIDS $!"; attendre_port 587
}

arreter() { [ -n "$PIDS" ] && kill $PIDS 2>/dev/null; wait 2>/dev/null; PIDS=""; }
trap arreter EXIT
