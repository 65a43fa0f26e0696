#!/usr/bin/env bash
# Builds and starts the program on this machine, with the SQL Server and order service stand-ins
# (stubs/) and the sample of stubs/sample/ for a first run. A database file, data file and
# ServerDetail.txt already beside the program are kept.
set -e
top=$(cd "$(dirname "$0")" && pwd)
dotnet build "$top/src" -v q -nologo
dotnet build "$top/stubs" -v q -nologo
bin="$top/src/bin/Debug/net48"
cd "$bin"
cp -n "$top"/stubs/sample/{ServerDetail.txt,AppSettings.config,orders.json} .
if [ -z "$DISPLAY" ]; then
  export DISPLAY=:99
  Xvfb :99 -screen 0 1024x768x24 & sleep 1
  icewm & sleep 1
fi
dotnet "$top/stubs/bin/Debug/net10.0/Stubs.dll" sqlserver shop.db 1433 "$top/src/Schema.sql" "$top/stubs/sample/shop.sql" &
dotnet "$top/stubs/bin/Debug/net10.0/Stubs.dll" orders orders.json 8080 &
trap 'kill $(jobs -p)' EXIT
# The mono binary under the program's name gives the process that name, which FrmSync's
# second-copy check looks for.
cp "$(readlink -f "$(command -v mono)")" OrderDownload
MONO_IOMAP=all MONO_WINFORMS_XIM_STYLE=disabled ./OrderDownload OrderDownload.exe
