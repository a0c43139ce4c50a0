#!/usr/bin/env bash
# The program's start: build, put the built parts into web/bin, prepare the database and its
# document folders (db/setup.sh), and run the web application through web/host on 127.0.0.1, with
# the program's event log in /var/lib/dorrador/eventlog and a virtual X display (Xvfb) for the
# Windows Forms calls of the framework (003 BasicFunctions.DoEvents, as a lock wait calls it).
#   Usage: web/start.sh [port]   (port 8080 if none)
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
export MONO_EVENTLOG_TYPE=local:/var/lib/dorrador/eventlog
# The timer service's interval in seconds (web/Global.asax) and the folder of the EWS stand-in's mailboxes.
export TIMER_SERVICE_INTERVAL="${TIMER_SERVICE_INTERVAL:-60}" EWS_MAILBOX_FOLDER="${EWS_MAILBOX_FOLDER:-/var/lib/dorrador/ews}"
command -v Xvfb >/dev/null || { apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq xvfb; }
dotnet build Enterprise.sln
dotnet build web/host/host.csproj   # also copies host.exe into web/bin
shopt -s nullglob
for f in [0-9]*/*/bin/Debug/*.dll stubs/*/bin/Debug/*.dll; do cp -f "$f" web/bin/; done
if [ -x db/setup.sh ]; then WEB_ROOT_NAME="127.0.0.1:${1:-8080}" db/setup.sh; fi
# The X display on a free number and the stand-in servers (stubs/StandIns: it points the settings
# at them in the timer's session and writes eBay's address for the proxy); they end with the host.
display=$(mktemp) standins=$(mktemp)
Xvfb -displayfd 1 -nolisten tcp >"$display" 2>/dev/null & xvfb=$!
mono stubs/StandIns/bin/Debug/StandIns.exe "$(sed -n 's/.*key="TimerServiceClientID" value="\([^"]*\)".*/\1/p' web/Web.config)" >"$standins" & standin=$!
trap 'kill $xvfb $standin; rm -f "$display" "$standins"' EXIT
until [ -s "$display" ] && [ -s "$standins" ]; do kill -0 $standin; sleep 0.2; done
export DISPLAY=":$(cat "$display")" EBAY_TRADING_API_URL="$(cat "$standins")"
cd web && mono bin/host.exe --port "${1:-8080}"
