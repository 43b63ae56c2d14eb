#!/bin/bash
# Builds the solution and runs every test under Mono.
set -euo pipefail
cd "$(dirname "$0")"

# The files build paths with backslashes; Mono's interpreter lets the engine's assemblies load
# without WPF's until a WPF member is really used.
export MONO_IOMAP=all MONO_ENV_OPTIONS=--interpreter

dotnet build FuseCharts.sln
xvfb-run -a dotnet test tests/FuseCharts.Tests/FuseCharts.Tests.vbproj --no-build
