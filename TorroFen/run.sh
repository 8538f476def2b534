#!/usr/bin/env bash
# Starts TorroFen with all it needs: the SQL Server stand-in with the lines' tables
# (src/CommDataCache.sql), a socat pty pair and a meter stand-in for each sample line of
# src/ComListConfig.js, then the program under Mono, on $DISPLAY or else under xvfb-run.
# The stand-ins end with the program. Ports: SQL 127.0.0.1:14330 (My.Settings.myConnectionString1),
# Modbus TCP 127.0.0.1:5020 (src/ModbusTcpServer.js).
set -eu
root="$(cd "$(dirname "$0")/.." && pwd)"
bin="$root/TorroFen/src/bin/Debug/net48"
if [ "${1:-}" = --program ]; then
  cd "$bin"
  LD_PRELOAD="$root/stubs/serial/libptyserial.so" mono TorroFen.exe || true
  # The tray menu's 重启程序 starts the program anew and ends this one: wait for that one too.
  while pgrep -f "$bin/TorroFen.exe" >/dev/null; do sleep 1; done
  exit 0
fi
cd "$root"
dotnet build -nologo -v q TorroFen/src/TorroFen.vbproj
dotnet build -nologo -v q stubs/SqlServer/SqlServerStandIn.csproj
dotnet build -nologo -v q stubs/Meter/Meter.csproj
gcc -shared -fPIC -o stubs/serial/libptyserial.so stubs/serial/ptyserial.c -ldl

pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll --port 14330 --data "$(mktemp -d)" \
  --sa-password 'Suite#Test1' --script TorroFen/src/CommDataCache.sql &
pids+=($!)
for i in 0 1; do
  rm -f /tmp/ttyLine$i /tmp/ttyDev$i
  socat pty,raw,echo=0,link=/tmp/ttyLine$i pty,raw,echo=0,link=/tmp/ttyDev$i &
  pids+=($!)
done
for i in $(seq 100); do
  [ -e /tmp/ttyDev0 ] && [ -e /tmp/ttyDev1 ] && (echo > /dev/tcp/127.0.0.1/14330) 2>/dev/null && break
  sleep 0.2
done
# Each meter answers with these values, one for each dataAddress of its line.
meter=stubs/Meter/bin/Debug/net10.0/Meter.dll
dotnet $meter /tmp/ttyDev0 0340=215.5 0342=1200 0344=-70000 & pids+=($!)
dotnet $meter /tmp/ttyDev1 0350=-12 0352=3.25 0354=4000000000 & pids+=($!)

self="$root/TorroFen/run.sh"
if [ -n "${DISPLAY:-}" ]; then bash "$self" --program; else xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" bash "$self" --program; fi
