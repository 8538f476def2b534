#!/usr/bin/env bash
# Builds the whole suite and runs every test (README: "Build and test").
set -eu -o pipefail
cd "$(dirname "$0")"
# The serial cable's stand-in: Mono's SerialPort needs this shim to open a pty (stubs/serial).
gcc -shared -fPIC -o stubs/serial/libptyserial.so stubs/serial/ptyserial.c -ldl
# SQL Server's stand-in (stubs/SqlServer) with the lines' tables, started before the tests on port 14330.
dotnet build -nologo -v q stubs/SqlServer/SqlServerStandIn.csproj
sqldata="$(mktemp -d)"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll --port 14330 --data "$sqldata" \
  --sa-password 'Suite#Test1' --script TorroFen/src/CommDataCache.sql &
sqlpid=$!
trap 'kill $sqlpid 2>/dev/null || true; rm -rf "$sqldata"' EXIT
for i in $(seq 150); do (echo > /dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done
# The meter stand-in, which the serial-line tests start (stubs/Meter).
dotnet build -nologo -v q stubs/Meter/Meter.csproj
export LD_PRELOAD="$PWD/stubs/serial/libptyserial.so"
out="$(mktemp)"
status=0
# -noreset: an X server that resets when its last client leaves refuses a client that comes meanwhile,
# and Mono's Windows Forms opens the display just after a first connection closes.
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test Suite.sln 2>&1 | tee "$out" || status=$?
# One closing line for both test projects.
sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+).*/\1 \2/p' "$out" |
  awk '{ f += $1; p += $2 } END { printf "%d passed, %d failed\n", p, f }'
rm -f "$out"
exit $status
