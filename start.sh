#!/usr/bin/env bash
# Starts one program of the suite with the stand-ins it needs: ./start.sh NAME
cd "$(dirname "$0")" || exit 2
case "$1" in
  affaireannul)
    dotnet build 004_AffaireannulADV2/src -nologo -v q && dotnet build stubs/SqlServer -nologo -v q || exit 1
    . stubs/env.sh
    demarrer_sqlserver && demarrer_mail || exit 1
    mono 004_AffaireannulADV2/src/bin/Debug/net48/AffaireannulADV2.exe
    sleep 1 ;;
  ihmetl)
    dotnet build 005_IHMETL/src -nologo -v q && dotnet build stubs/SqlServer -nologo -v q || exit 1
    . stubs/env.sh
    creer_oracle
    demarrer_sqlserver || exit 1
    fenetre 005_IHMETL/src/bin/Debug/net48/IHM_ETL.exe ;;
  exporthebdosage)
    dotnet build 006_ExportHebdoSage/src -nologo -v q || exit 1
    . stubs/env.sh
    creer_base run/access/BDD_Pilotage.mdb 006_ExportHebdoSage/src/sql/BDD_Pilotage.sql
    fenetre 006_ExportHebdoSage/src/bin/Debug/net48/Export_Hebdo_Sage.exe ;;
  exportsage)
    dotnet build 002_ExportSage/src -nologo -v q || exit 1
    . stubs/env.sh
    creer_base run/access/BDD_Compta.mdb 002_ExportSage/src/sql/BDD_Compta.sql
    creer_base run/access/BDD_Pilotage.mdb 006_ExportHebdoSage/src/sql/BDD_Pilotage.sql
    mkdir -p run/sage/source run/sage/destination run/sage/sauvegarde run/sage/eat
    demarrer_mail || exit 1
    fenetre 002_ExportSage/src/bin/Debug/net48/Export_Sage.exe ${2:+"$2"}
    sleep 1 ;;
  exportsagedate)
    dotnet build 003_ExportSageDate/src -nologo -v q || exit 1
    . stubs/env.sh
    # The program's C:\Bases\... paths land under the folder "C:" of the working folder.
    creer_base "C:/Bases/BDD_Compta.mdb" 002_ExportSage/src/sql/BDD_Compta.sql
    mkdir -p "C:/Bases/Sage_SAV"
    fenetre 003_ExportSageDate/src/bin/Debug/net48/Export_Sage_Date.exe ;;
  *) echo "usage: ./start.sh affaireannul|ihmetl|exporthebdosage|exportsage|exportsagedate" >&2; exit 2 ;;
esac
