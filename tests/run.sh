#!/usr/bin/env bash
# The README's test command: builds the program and its tests, then runs the tests under Mono and
# Xvfb with the device stand-ins of stubs/ set up (native library, COM ports, sensor, registry).
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build -nologo -v q tests/PRILATEC.Tests.vbproj
bin=$PWD/tests/bin/Debug/net48
export INSTRUMENT_STUBS=${INSTRUMENT_STUBS:-$(mktemp -d)}
# The tests write the instrument's data under /SDMemory: they get an empty one of their own.
sd=$(mktemp -d)
mkdir -p /SDMemory
unshare -m bash -c "mount --bind '$sd' /SDMemory && xvfb-run -a -s '-screen 0 800x600x24' \
    bash stubs/start.sh --devices-only '$bin' dotnet test tests/PRILATEC.Tests.vbproj --no-build -v q"
