#!/usr/bin/env bash
# Starts the PLC stand-in (stubs/PlcStandIn) behind a pty that socat links as COM<n> in the current
# folder, so that Serial_Open(n) opens it. Usage: plc-standin.sh N [command ...]
# With a command it runs that command and then stops the stand-in; without one it runs until stopped.
set -e
n=$1
shift
here=$(cd "$(dirname "$0")" && pwd)
dll="$here/PlcStandIn/bin/Debug/net10.0/PlcStandIn.dll"
[ -f "$dll" ] || dotnet build "$here/PlcStandIn" >&2
socat pty,link="COM$n",raw,echo=0 EXEC:"dotnet $dll" &
pid=$!
trap 'kill $pid 2>/dev/null' EXIT
while [ ! -e "COM$n" ]; do sleep 0.1; done
if [ $# -gt 0 ]; then "$@"; else wait $pid; fi
