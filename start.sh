#!/usr/bin/env bash
# Starts one program of the suite: ./start.sh affaireannul
cd "$(dirname "$0")" || exit 2
export MONO_IOMAP=all LANG=fr_FR.UTF-8
case "$1" in
  affaireannul)
    dotnet build 004_AffaireannulADV2/src -nologo -v q || exit 1
    mono 004_AffaireannulADV2/src/bin/Debug/net48/AffaireannulADV2.exe ;;
  *) echo "usage: ./start.sh affaireannul" >&2; exit 2 ;;
esac
