#!/usr/bin/env bash
# Start command of the updater with the roaster stand-in: a socat pty pair whose updater end is
# the link COM5 in run/roaster, the datalogger's bootloader (device.py) on the other end, and
# CFUpdater.exe under Mono (MONO_IOMAP=all, LD_PRELOAD=run/ptyioctl.so, a display from Xvfb).
# Usage: stubs/roaster/start.sh <firmware.hex> [device.py options: --resend N --eeprom --lockbits]
set -u
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "$here/../.." && pwd)
hex=$(realpath "$1"); shift
exe=$root/src/CFUpdater/bin/Debug/net48/CFUpdater.exe
run=$root/run/roaster
[ -e "$exe" ] || dotnet build "$root/src/CFUpdater/CFUpdater.csproj" -nologo -v q > /dev/null
mkdir -p "$run" && cd "$run" || exit 1
rm -f "$(dirname "$exe")/OK.dat" received.bin COM5 device.pty

socat pty,raw,echo=0,link=COM5 pty,raw,echo=0,link=device.pty &
socat_pid=$!
for _ in $(seq 50); do [ -e COM5 ] && [ -e device.pty ] && break; sleep 0.1; done
python3 "$here/device.py" device.pty --out received.bin "$@" &
device_pid=$!

updater=(env MONO_IOMAP=all LD_PRELOAD="$root/run/ptyioctl.so" mono "$exe" COM5 "$hex")
if [ -n "${DISPLAY:-}" ]; then "${updater[@]}"; else xvfb-run -a "${updater[@]}"; fi
echo "updater closed with exit code $?"
for _ in $(seq 20); do kill -0 $device_pid 2>/dev/null || break; sleep 0.1; done
kill $device_pid 2>/dev/null
wait $device_pid; device_rc=$?
kill $socat_pid 2>/dev/null; wait $socat_pid 2>/dev/null

ok=$(dirname "$exe")/OK.dat
if [ -e "$ok" ]; then echo "OK.dat: $ok"; else echo "OK.dat: none (expected at $ok)"; fi
echo "device image: $run/received.bin"
exit $device_rc
