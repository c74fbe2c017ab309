#!/usr/bin/env bash
# Builds everything and runs all tests under Mono, with the stand-ins that the tests need:
# a socat pty pair for the serial pole display, a CUPS queue that prints to PDF, and Xvfb with
# two screens.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build ElveTra.CustomerDisplay.slnx -c Release -nologo -v q

work=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null || true; rm -rf "$work"' EXIT

# Serial pole display: the display opens pole-display, the tests read pole-peer.
gcc -shared -fPIC -o "$work/ptyioctl.so" stubs/ptyioctl.c -ldl
socat pty,raw,echo=0,link="$work/pole-display" pty,raw,echo=0,link="$work/pole-peer" &
for _ in $(seq 50); do [ -e "$work/pole-peer" ] && break; sleep 0.1; done
export CUSTOMER_DISPLAY_TEST_PTY="$work"

# PDF printer: start CUPS unless it runs (no systemd here) and add a cups-pdf queue. cups-pdf
# writes each job to PDF in the home that passwd gives the job's user, root included.
lpstat -r | grep -q 'is running' || cupsd
for _ in $(seq 50); do lpstat -r | grep -q 'is running' && break; sleep 0.2; done
export CUSTOMER_DISPLAY_TEST_PRINTER=CustomerDisplayPdf
lpadmin -p "$CUSTOMER_DISPLAY_TEST_PRINTER" -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_noopt.ppd
export CUSTOMER_DISPLAY_TEST_PDF="$(getent passwd "$(id -un)" | cut -d: -f6)/PDF"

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
