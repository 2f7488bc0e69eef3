#!/usr/bin/env bash
# Installs what the build and the tests need here: Mono to run the net48 build, Xvfb for the display
# that Motor's WinForms Control needs, the time zone data, and PPP_PEER (Remoting's PC peer) as
# this machine. The .NET SDK restores the NuGet packages.
set -eu
need=""
command -v mono >/dev/null || need="$need mono-devel"
command -v xvfb-run >/dev/null || need="$need xvfb xauth"
[ -d /usr/share/zoneinfo/Europe ] || need="$need tzdata"
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
grep -qiw "PPP_PEER" /etc/hosts || echo "127.0.0.1 PPP_PEER" >> /etc/hosts
