#!/bin/sh
# Starts the program on the stand-ins of stubs/: the CUPS-PDF printer (impresora.sh) and SQLite in
# place of SQL Server (SqlClient.vb), with the example data (ejemplo.sql) in the folder KIOSKO_DATA
# (datos/ by default). With no display ($DISPLAY empty) it runs inside xvfb-run.
set -e
cd "$(dirname "$0")/.."
sh stubs/impresora.sh
export KIOSKO_DATA="${KIOSKO_DATA:-$PWD/datos}"
mkdir -p "$KIOSKO_DATA"
for catalogo in Calrireleventos Calrirel2; do
    [ -f "$KIOSKO_DATA/$catalogo.db" ] || cat src/Calrirel.sql stubs/ejemplo.sql | sqlite3 "$KIOSKO_DATA/$catalogo.db"
done
dotnet build src
export LANG=es_ES.UTF-8
if [ -n "$DISPLAY" ]; then
    exec mono src/bin/Debug/net48/KioskoCalrirel.exe
else
    exec xvfb-run -a -s "-screen 0 1600x1000x24" mono src/bin/Debug/net48/KioskoCalrirel.exe
fi
