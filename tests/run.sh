#!/usr/bin/env bash
# The project's test command: builds the program, the stand-ins and the tests, starts the
# stand-ins (stubs/) and a virtual display, runs the tests, and stops what it started.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build src/BatchShipmentThread.vbproj
dotnet build stubs/Stubs.vbproj
Xvfb :42 -screen 0 1024x768x24 -nolisten tcp &
xvfb=$!
mono stubs/bin/Debug/net48/Stubs.exe &
stubs=$!
trap 'kill $stubs $xvfb' EXIT
for i in $(seq 100); do (exec 3<>/dev/tcp/localhost/1433) 2>/dev/null && break; sleep 0.2; done
DISPLAY=:42 dotnet test tests/BatchShipmentThread.Tests
