#!/bin/bash
# Builds the solution and runs every test under Mono.
set -euo pipefail
cd "$(dirname "$0")"

# The files build paths with backslashes; Mono's interpreter lets the engine's assemblies load
# without WPF's until a WPF member is really used.
export MONO_IOMAP=all MONO_ENV_OPTIONS=--interpreter

dotnet build FuseCharts.sln

# The stand-ins the tests reach: APS on PostgreSQL and the HTTP services on port 8765.
bash stubs/aps/setup.sh
export FUSECHARTS_TICKETS="$(mktemp -d)"
python3 stubs/services/server.py 8765 "$FUSECHARTS_TICKETS" &
server=$!
trap 'kill $server' EXIT
for i in $(seq 30); do (echo > /dev/tcp/127.0.0.1/8765) 2>/dev/null && break; sleep 0.5; done

xvfb-run -a dotnet test tests/FuseCharts.Tests/FuseCharts.Tests.vbproj --no-build
