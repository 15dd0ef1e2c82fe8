#!/usr/bin/env bash
# Starts the instrument stand-in (stubs/Instrument) for one model behind a pseudo-terminal or a
# TCP port on 127.0.0.1, and keeps it there until stopped:
#   stubs/start-instrument.sh MODEL PTY-PATH|PORT SERIAL [COUNT ...]
# A PTY-PATH is where the pseudo-terminal appears (give it to UsbConnection.Port); a PORT is a
# TCP port on 127.0.0.1 (give 127.0.0.1 and it to TCPConnection).
set -e
here=$(cd "$(dirname "$0")" && pwd)
model=$1; where=$2; shift 2
dotnet build -v q --nologo "$here/Instrument" >/dev/null
program="dotnet $here/Instrument/bin/Debug/net10.0/Instrument.dll $model $*"
if [[ $where =~ ^[0-9]+$ ]]; then
  exec socat TCP-LISTEN:"$where",bind=127.0.0.1,reuseaddr,fork EXEC:"$program"
else
  exec socat pty,raw,echo=0,link="$where" EXEC:"$program"
fi
