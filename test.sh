#!/usr/bin/env bash
# Builds VarioLib, its stand-ins and tests, and runs all tests under Mono against the stand-ins.
# setup.sh installs what it needs from Debian's packages, and NuGet restores the packages.
# Ends with the line "N passed, N failed".
set -eu
cd "$(dirname "$0")"

bash setup.sh

# xasrv's build installs it in /varioultra, where Mp3PlayerEx starts it.
dotnet build stubs/xasrv -nologo -v q
dotnet build tests -nologo -v q
dotnet build examples -nologo -v q
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"

# The stand-ins' settings: the folders and trace file of this run, and the device's identity.
work=$(mktemp -d); echo "stand-in files: $work"
mkdir -p "$work/home" "$work/root" "$work/ports"
export HOME="$work/home" MONO_IOMAP=all
export VARIO_TRACE="$work/trace.txt" VARIO_ROOT="$work/root" VARIO_PORTS="$work/ports"
export VARIO_MODEL=40 VARIO_BOOT_VERSION=0x0103 VARIO_DRV_VERSION=0x04030201 VARIO_FW_VERSION=0x02050100 \
  VARIO_OS_VERSION=0x07010200 VARIO_OS_CRC=0x0BADF00D VARIO_HW_REVISION_MODULE=5 VARIO_HW_REVISION_MAINBOARD=6 \
  VARIO_PC_TYPE=1 VARIO_CPU_ID=A1A2A3A4A5A6A7A8 VARIO_SD_CID=C102030405060708090A0B0C0D0E0FCF \
  VARIO_BT_MAC=00:1E:C0:11:22:33 VARIO_DEVICE_SN=VU40TEST VARIO_PCB_SN=PCB47110 \
  VARIO_BATTERY=-310,-300,2500,1800,3850,72,1,1,0,1,1,1790,2480 \
  VARIO_BT_DEVICES="1122334455=Phone=1234;A0B0C0D0E0F0=Laptop=0000"

# The tests share the driver and the input thread, so they run one at a time.
status=0
xvfb-run -a mono "$runner" tests/bin/Debug/net48/VarioLib.Tests.dll -appdomains denied -parallel none -xml "$work/results.xml" "$@" || status=$?
if [ -f "$work/results.xml" ]; then
  sed -n 's/.*<assembly [^>]*passed="\([0-9]*\)" failed="\([0-9]*\)".*/\1 passed, \2 failed/p' "$work/results.xml" | head -n 1
fi
exit $status
