#!/bin/bash
# Stand-in for a fibre-optic test instrument (not the real device): one command that builds the
# preload library and the stand-in if needed, makes the pty pair with socat (PriteNor's end linked
# as /dev/ttyUSB<n>, the stand-in's end as /tmp/instrument<n>) and plays one instrument until
# Ctrl-C or QUIT; socat is stopped on exit.
#
#   stubs/instrument/run.sh <n> --model ovx --version 2100 --trace t.TRC --lts a.lts ...
#   (stubs/instrument/run.sh --help lists the options)
#
# Then start the program with the preload, so Mono's SerialPort can open the pty:
#   LD_PRELOAD=$PWD/stubs/instrument/preload.so mono src/bin/.../PriteNor.exe
set -euo pipefail
here="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
exe="$here/bin/Release/net48/Instrument.exe"

build() {
    if [ ! -f "$here/preload.so" ] || [ "$here/preload.c" -nt "$here/preload.so" ]; then
        gcc -shared -fPIC -O2 -Wall -o "$here/preload.so" "$here/preload.c" -ldl
    fi
    local newer
    newer=$(find "$here" -maxdepth 1 \( -name '*.vb' -o -name '*.vbproj' \) -newer "$exe" 2>/dev/null | head -1 || true)
    if [ ! -f "$exe" ] || [ -n "$newer" ]; then
        dotnet build -nologo -v q -c Release "$here/Instrument.vbproj" >&2
    fi
}

if [ "${1:-}" = "--help" ] || [ $# -eq 0 ]; then
    build
    echo "usage: $0 <n> [stand-in options]   (port /dev/ttyUSB<n>, stand-in end /tmp/instrument<n>)"
    exec mono "$exe" --help
fi
n="$1"; shift
case "$n" in *[!0-9]*) echo "$0: first argument is the port number n of /dev/ttyUSB<n>" >&2; exit 2;; esac
build

host="/dev/ttyUSB$n"
dev="/tmp/instrument$n"
for link in "$host" "$dev"; do
    if [ -e "$link" ] && [ ! -L "$link" ]; then echo "$0: $link exists and is not a link; pick another n" >&2; exit 1; fi
done
pids=()
cleanup() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; wait 2>/dev/null || true; }
trap cleanup EXIT
trap 'exit 130' INT TERM
socat pty,raw,echo=0,link="$host" pty,raw,echo=0,link="$dev" &
pids+=($!)
for _ in $(seq 50); do [ -e "$host" ] && [ -e "$dev" ] && break; sleep 0.1; done
[ -e "$dev" ] || { echo "$0: socat made no pty pair" >&2; exit 1; }
echo "pty pair: $host (for PriteNor, start it with LD_PRELOAD=$here/preload.so) <-> $dev (stand-in)" >&2
# In the background (stdin kept) so that a TERM to this script stops both at once.
mono "$exe" --port "$dev" --host-port "$host" "$@" <&0 &
pids+=($!)
wait "${pids[1]}"
