#!/usr/bin/env bash
# Stand-in for a serial device: a virtual null-modem cable. socat joins /tmp/ttyMySerial0 (the
# program's end) to /tmp/ttyMySerial1 (the device's end); CMD runs with ptyshim.so preloaded, so
# that Mono's SerialPort can open a pseudo-terminal. Usage: bash stubs/virtual-port.sh CMD...
here=$(cd "$(dirname "$0")" && pwd)
[ "$here/ptyshim.so" -nt "$here/ptyshim.c" ] || gcc -shared -fPIC -o "$here/ptyshim.so" "$here/ptyshim.c" -ldl || exit 1
rm -f /tmp/ttyMySerial0 /tmp/ttyMySerial1
socat pty,rawer,link=/tmp/ttyMySerial0 pty,rawer,link=/tmp/ttyMySerial1 &
cable=$!
for i in $(seq 50); do [ -e /tmp/ttyMySerial0 ] && [ -e /tmp/ttyMySerial1 ] && break; sleep 0.1; done
LD_PRELOAD=$here/ptyshim.so "$@"
rc=$?
kill $cable; wait $cable
exit $rc
