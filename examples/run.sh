#!/usr/bin/env bash
# Builds and runs the example against the stand-ins, then shows what the device showed and did.
set -eu
cd "$(dirname "$0")/.."
bash setup.sh
dotnet build examples -nologo -v q >/dev/null
export MONO_IOMAP=all VARIO_TRACE="$(mktemp)"
export VARIO_MODEL="${VARIO_MODEL:-40}" VARIO_FW_VERSION="${VARIO_FW_VERSION:-0x02050100}" VARIO_OS_VERSION="${VARIO_OS_VERSION:-0x07010200}"
xvfb-run -a mono examples/bin/Debug/net48/Example.exe
echo "Trace of the stand-in device ($VARIO_TRACE):"
cat "$VARIO_TRACE"
