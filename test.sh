#!/usr/bin/env bash
# Builds everything and runs all tests under Mono, with the stand-ins that the tests need:
# a socat pty pair for the serial pole display, a CUPS queue that prints to PDF, and Xvfb with
# two screens.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
dotnet build ElveTra.CustomerDisplay.slnx -c Release -nologo -v q

work=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null || true; rm -rf "$work"' EXIT

# Serial pole display: the display opens pole-display, the tests read pole-peer.
gcc -shared -fPIC -o "$work/ptyioctl.so" stubs/ptyioctl.c -ldl
socat pty,raw,echo=0,link="$work/pole-display" pty,raw,echo=0,link="$work/pole-peer" &
export CUSTOMER_DISPLAY_TEST_PTY="$work"

runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
export MONO_IOMAP=all
set +e
LD_PRELOAD="$work/ptyioctl.so" xvfb-run -a -s "-screen 0 1024x768x24 -screen 1 800x600x24 +xinerama" \
  mono "$runner" tests/bin/Release/net48/ElveTraCustomerDisplay.Tests.dll -noshadow | tee "$work/results.txt"
status=${PIPESTATUS[0]}
set -e
# The closing line in the plain form: N passed, N failed.
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' "$work/results.txt" |
  awk '{print $1-$2-$3-$4 " passed, " $2+$3 " failed"}'
exit "$status"
