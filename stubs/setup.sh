# Sourced by start.sh and tests/run.sh: builds the program, its tests and the stand-ins, makes
# the serial cable (socat: /dev/ttyS99 for the program, /tmp/xbee for the XBee stand-in) and,
# where there is no display, an Xvfb one. What it starts ends with the script that sourced it.
cd "$(dirname "${BASH_SOURCE[0]}")/.."
mkdir -p stubs/lib
gcc -shared -fPIC -O2 -o stubs/lib/libserialline.so stubs/serialline.c -ldl
gcc -shared -fPIC -O2 -o stubs/lib/libkernel32.so stubs/kernel32.c
ln -sf libkernel32.so stubs/lib/libadvapi32.so
dotnet build tests -nologo -v q
trap 'kill $(jobs -p) 2>/dev/null' EXIT
socat pty,raw,echo=0,link=/dev/ttyS99 pty,raw,echo=0,link=/tmp/xbee &
if [ -z "${DISPLAY:-}" ]; then
    display=$(mktemp)
    Xvfb -displayfd 3 -screen 0 1024x768x24 3>"$display" 2>/dev/null &
    until [ -s "$display" ]; do sleep 0.1; done
    export DISPLAY=:$(cat "$display")
fi
until [ -e /tmp/xbee ]; do sleep 0.1; done

# Mono programs started from here on get the serial-line library and find the
# kernel32/advapi32 stand-in.
export LD_PRELOAD=$PWD/stubs/lib/libserialline.so LD_LIBRARY_PATH=$PWD/stubs/lib
