#!/usr/bin/env bash
# Builds and runs the example against the stand-ins, then shows what the device showed and did.
set -eu
cd "$(dirname "$0")/.."
bash setup.sh
dotnet build examples -nologo -v q >/dev/null
export MONO_IOMAP=all VARIO_TRACE="$(mktemp)"
xvfb-run -a mono examples/bin/Debug/net48/Example.exe
echo "Trace of the stand-in device ($VARIO_TRACE):"
cat "$VARIO_TRACE"
