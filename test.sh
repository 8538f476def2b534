#!/usr/bin/env bash
# Builds the whole suite and runs every test (README: "Build and test").
set -eu
cd "$(dirname "$0")"
# The serial cable's stand-in: Mono's SerialPort needs this shim to open a pty (stubs/serial).
gcc -shared -fPIC -o stubs/serial/libptyserial.so stubs/serial/ptyserial.c -ldl
export LD_PRELOAD="$PWD/stubs/serial/libptyserial.so"
xvfb-run -a dotnet test Suite.sln
