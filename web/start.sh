#!/usr/bin/env bash
# The program's start: build, put the built parts into web/bin, prepare the database and its
# document folders (db/setup.sh), and run the web application through web/host on 127.0.0.1.
#   Usage: web/start.sh [port]   (port 8080 if none)
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build Enterprise.sln
dotnet build web/host/host.csproj   # also copies host.exe into web/bin
shopt -s nullglob
for f in [0-9]*/*/bin/Debug/*.dll stubs/*/bin/Debug/*.dll; do cp -f "$f" web/bin/; done
if [ -x db/setup.sh ]; then db/setup.sh; fi
cd web && exec mono bin/host.exe --port "${1:-8080}"
