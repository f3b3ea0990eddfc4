#!/usr/bin/env bash
# Starts one program of the suite with the stand-ins it needs: ./start.sh affaireannul
cd "$(dirname "$0")" || exit 2
case "$1" in
  affaireannul)
    dotnet build 004_AffaireannulADV2/src -nologo -v q && dotnet build stubs/SqlServer -nologo -v q || exit 1
    . stubs/env.sh
    demarrer_sqlserver && demarrer_mail || exit 1
    mono 004_AffaireannulADV2/src/bin/Debug/net48/AffaireannulADV2.exe
    sleep 1 ;;
  *) echo "usage: ./start.sh affaireannul" >&2; exit 2 ;;
esac
