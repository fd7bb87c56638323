#!/usr/bin/env bash
# Starts the companion here as a person would: builds when needed, lays out the stand-in runtime
# outside the repository, starts Xvfb when DISPLAY is unset, and runs the companion under Mono in
# a network namespace "elbera" with a veth pair on TEST-NET addresses (198.51.100.1/24 and
# 198.51.100.2/24), so the LAN bridge and mDNS stay on this machine. Needs root for the namespace.
set -euo pipefail
cd "$(dirname "$0")"
root="$PWD"
companion="$root/ElbeRa.C7000.Companion/src/bin/Release/net48/ElbeRa.C7000.Companion.exe"
[ -f "$companion" ] || ./build.sh
runtime="$(stubs/build-runtime.sh)"
meter="${C7000_STANDIN_METER:-/tmp/elbera-c7000-meter.txt}"
if [ ! -f "$meter" ]; then
    cat > "$meter" <<'METER'
# Stand-in C-7000, read again at every command (see stubs/SkCommIo.c for every key).
connected=1
usb=ready
firmware=25
state=idle
ring=low
measuring_ms=1500
lux=500
cct=6504
duv=0.0032
x=0.3127
y=0.3290
METER
fi

if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:77
    if [ ! -S /tmp/.X11-unix/X77 ]; then
        Xvfb :77 -screen 0 1280x1024x24 >/dev/null 2>&1 &
        sleep 1
    fi
fi

if ! ip netns list | grep -qw elbera; then
    ip netns add elbera
    ip netns exec elbera ip link add elbera0 type veth peer name elbera1
    ip netns exec elbera ip addr add 198.51.100.1/24 dev elbera0
    ip netns exec elbera ip addr add 198.51.100.2/24 dev elbera1
    ip netns exec elbera ip link set lo up
    ip netns exec elbera ip link set elbera0 up
    ip netns exec elbera ip link set elbera1 up
fi

# Mono keeps named mutexes inside one process, so the companion's own single-instance mutex cannot
# see another copy here; this lock stands in for it, with the same exit code 2.
exec 9>/tmp/elbera-c7000-companion.lock
if ! flock -n 9; then
    echo "Another ElbeRa C-7000 Companion is already running." >&2
    exit 2
fi

echo "Stand-in runtime folder: $runtime"
echo "Stand-in meter file:     $meter"
echo "Display:                 $DISPLAY (network namespace: elbera)"
exec ip netns exec elbera env DISPLAY="$DISPLAY" C7000_STANDIN_METER="$meter" \
    LD_LIBRARY_PATH="$root/stubs/build${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" \
    mono "$companion" "$@"
