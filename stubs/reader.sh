#!/usr/bin/env bash
# Stand-in for the RFID reader: makes a pseudo-terminal pair, starts the reader stand-in on one
# end with the tags given, and hands the other end to ASI4API.
# Usage: stubs/reader.sh UID... [-- COMMAND...]
#   Each UID is 16 hex digits, most significant first. With a COMMAND, it runs that client with
#   READER_PORT set to the port to open and the modem-line shim preloaded, then stops the
#   stand-in; without one, it runs until Ctrl-C. Either way it leaves nothing running.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
uids=()
while [ $# -gt 0 ] && [ "$1" != -- ]; do uids+=("$1"); shift; done
[ $# -gt 0 ] && shift
standin=$here/bin/Debug/net48/ReaderStandIn.exe
shim=$here/bin/modemlines.so
[ -f "$standin" ] || dotnet build "$here/ReaderStandIn.vbproj" >&2
[ -f "$shim" ] || gcc -shared -fPIC -o "$shim" "$here/modemlines.c" -ldl
dir=$(mktemp -d)
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait; rm -rf "$dir"' EXIT
trap 'exit 130' INT TERM
socat pty,raw,echo=0,link="$dir/reader" pty,raw,echo=0,link="$dir/port" 2>/dev/null &
pids+=($!)
until [ -e "$dir/reader" ] && [ -e "$dir/port" ]; do sleep 0.1; done
LD_PRELOAD=$shim mono "$standin" "$dir/reader" "${uids[@]}" > "$dir/log" &
pids+=($!)
until [ -s "$dir/log" ]; do kill -0 "${pids[1]}"; sleep 0.1; done
cat "$dir/log"
export READER_PORT=$dir/port LD_PRELOAD=$shim
echo "ASI4API opens $READER_PORT; run the client as: LD_PRELOAD=$shim mono CLIENT.exe"
if [ $# -gt 0 ]; then "$@"; else wait "${pids[1]}"; fi
