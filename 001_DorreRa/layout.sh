#!/usr/bin/env bash
# Lays out a run folder for the scheduler service (usage: layout.sh FOLDER): its log folder, its
# database made from db/ZoneDial.sql when absent, the bacwp stand-in where the service runs it, and
# LinkOPC, a copy of the system's sleep that stands for the OPC server's process.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
mkdir -p "$1" && cd "$1"
tools='C:/ZALDETIA Controls/BACnetTools'
mkdir -p C:/ZoneDial/Logs C:/ZoneDial/DB "$tools"
[ -e c: ] || ln -s C: c:
[ -f C:/ZoneDial/DB/ZoneDial.mdb ] || sqlite3 C:/ZoneDial/DB/ZoneDial.mdb < "$top/001_DorreRa/db/ZoneDial.sql"
cp "$top/stubs/bacwp/bin/Debug/net48/bacwp.exe" "$tools/"
chmod +x "$tools/bacwp.exe"
ln -sfn bacwp.exe "$tools/c:\\ZALDETIA Controls\\BACnetTools\\bacwp.exe"
ln -sfn "$tools/bacwp.exe" 'c:\ZALDETIA Controls\BACnetTools\bacwp.exe'
cp "$(command -v sleep)" LinkOPC
