#!/usr/bin/env bash
# Builds the whole suite and runs every test (README: "Build and test").
set -eu
cd "$(dirname "$0")"
xvfb-run -a dotnet test Suite.sln
