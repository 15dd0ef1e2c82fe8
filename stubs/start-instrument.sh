#!/usr/bin/env bash
# Starts the instrument stand-in (stubs/Instrument) and keeps it there until stopped.
#   stubs/start-instrument.sh MODEL PTY-PATH|PORT SERIAL [cal=HHHH] [COUNT ...]
# A PTY-PATH is where the pseudo-terminal appears (give it to UsbConnection.Port); a PORT is a
# TCP port on 127.0.0.1 (give 127.0.0.1 and it to TCPConnection).
#   stubs/start-instrument.sh discover ADDRESS MODEL SERIAL HARDWARE-ADDRESS [ADDRESS ...]
# starts TCP instruments for Ethernet discovery: each on port 10001 of its own loopback address
# (127.0.0.2, 127.0.0.3, ...), and one responder to discovery requests on 127.0.0.1:30718.
set -e
here=$(cd "$(dirname "$0")" && pwd)
dotnet build -v q --nologo "$here/Instrument" >/dev/null
program="dotnet $here/Instrument/bin/Debug/net10.0/Instrument.dll"
if [[ $1 == discover ]]; then
  shift
  instruments=()
  while [[ $# -ge 4 ]]; do
    socat TCP-LISTEN:10001,bind="$1",reuseaddr,fork EXEC:"$program $2 $3" &
    instruments+=("$1=$4")
    shift 4
  done
  $program respond "${instruments[@]}" &
  trap 'kill $(jobs -p) 2>/dev/null' EXIT
  wait
fi
model=$1; where=$2; shift 2
if [[ $where =~ ^[0-9]+$ ]]; then
  exec socat TCP-LISTEN:"$where",bind=127.0.0.1,reuseaddr,fork EXEC:"$program $model $*"
else
  exec socat pty,raw,echo=0,link="$where" EXEC:"$program $model $*"
fi
