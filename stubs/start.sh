#!/bin/sh
# Starts the stand-in units (stubs/Units: the MAC=IP arguments, or two NC9200 units and one
# NC9300 unit on 127.0.0.2-4)
# and the configurator pointed at them: BroadcastAddress 127.255.255.255, and the stand-ins
# for notepad.exe (stubs/Notepad) and PuTTY (stubs/PuTTY) found where the program looks for them.
set -e
cd "$(dirname "$0")/.."
dotnet build NC9200Config.sln -v q -nologo
out=NC9200Config/src/bin/Debug/net48
sed -i 's/key="BroadcastAddress" value="[^"]*"/key="BroadcastAddress" value="127.255.255.255"/' $out/NC9200Config.exe.config
[ $# -gt 0 ] || set -- 0.36.119.1.2.3=127.0.0.2 0.2.3.4.5.6=127.0.0.3 B827EB010203=127.0.0.4
mono stubs/Units/bin/Debug/net48/StandInUnits.exe "${TMPDIR:-/tmp}/units" "$@" &
units=$!
trap 'kill $units' EXIT INT TERM
PATH="$PWD/stubs/Notepad:$PATH" ProgramFiles="$PWD/stubs" MONO_IOMAP=all mono $out/NC9200Config.exe
