#!/bin/sh
# Stand-in for the batch file that the engine's settings name (_BAT_TRANSFERT_ACCESS_): copies the
# warehouse tables from the SQL Server stand-in's file into the Access stand-in's BDD_Pilotage file.
# ETL_SQLSERVER_DB and ETL_ACCESS_DB override the two files.
SOURCE=${ETL_SQLSERVER_DB:-run/sqlserver/Pilotage.db}
CIBLE=${ETL_ACCESS_DB:-run/access/BDD_Pilotage.mdb}
mkdir -p "$(dirname "$CIBLE")"
for t in $(sqlite3 "$SOURCE" "SELECT name FROM sqlite_master WHERE type = 'table'"); do
  { echo "DROP TABLE IF EXISTS \"$t\";"; sqlite3 "$SOURCE" ".dump \"$t\""; } | sqlite3 "$CIBLE" || exit 1
done
