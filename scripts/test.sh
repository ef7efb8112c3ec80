#!/usr/bin/env bash
# The test command: builds the solution, starts what the tests need, runs the tests under Xvfb
# (the WinApp's forms need a display) and stops what it started.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
export MONO_IOMAP=all TZ=America/Mexico_City
dotnet build "$root/AlraTecPoS.sln"
"$root/scripts/start.sh"
trap '"$root/scripts/stop.sh"' EXIT
xvfb-run -a dotnet test "$root/tests/AlraTecPoS.Tests/AlraTecPoS.Tests.vbproj" --no-build
