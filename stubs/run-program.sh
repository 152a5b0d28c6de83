#!/bin/bash
# Starts the program as a user runs it here: MariaDB and both stand-ins (the HO one on the store
# file named, else the state folder's), Xvfb when there is no DISPLAY, then the program; stops
# what it started when the program ends. Usage: stubs/run-program.sh [HO store file]
set -e
cd "$(dirname "$0")/.."
[ -z "$1" ] || export HO_STORE=$(realpath "$1")
dotnet build src/BranchSyncFromHO.vbproj -nologo -v q
if [ -z "$DISPLAY" ]; then
  Xvfb :90 -screen 0 1024x768x24 >/dev/null 2>&1 & XVFB=$!
  export DISPLAY=:90
fi
trap 'bash stubs/services.sh stop; [ -z "$XVFB" ] || kill $XVFB' EXIT
bash stubs/services.sh start
MONO_IOMAP=all mono src/bin/Debug/net48/BranchSyncFromHO.exe
