#!/usr/bin/env bash
# Starts GardaVan, the trend viewer, on $DISPLAY or else under xvfb-run. It reads the line tables
# that TorroFen fills through the SQL Server stand-in on 127.0.0.1:14330
# (My.Settings.myConnectionString1): start TorroFen first with TorroFen/run.sh.
set -eu
root="$(cd "$(dirname "$0")/.." && pwd)"
dotnet build -nologo -v q "$root/GardaVan/src/GardaVan.vbproj"
cd "$root/GardaVan/src/bin/Debug/net48"
if [ -n "${DISPLAY:-}" ]; then mono GardaVan.exe; else xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" mono GardaVan.exe; fi
