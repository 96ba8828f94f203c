#!/usr/bin/env bash
# The project's commands (see README.md):
#   bash run.sh build          builds every part and the stand-ins in stubs/ into bin/
#   bash run.sh test           builds, then runs the tests (under Xvfb)
#   bash run.sh start          builds, then runs DORVONIA.exe on the hardware stand-in (Xvfb without DISPLAY)
#   bash run.sh example [FILE] builds, then runs sequence FILE (default bin/SeqExample.xml) on unit 0 of the hardware stand-in
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
XUNIT=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe

build() {
    mkdir -p bin
    gcc -shared -fPIC -O2 -o bin/libkernel32stub.so stubs/kernel32/kernel32.c -lpthread
    dotnet build B310.slnx -nologo -v q
}

# One build or test run at a time in this tree.
exec 9>"${TMPDIR:-/tmp}/b310-run.lock"; flock 9

case "${1:-}" in
    build) build ;;
    test)
        build
        cd bin
        # In a network namespace of their own the tests reach loopback only (the host name's
        # first address, where TCPSCADAComm listens, is then 127.0.0.1). Their Xvfb takes any
        # client (-ac): xvfb-run's cookie is filed under the host name, and a machine whose host
        # name is set after the start refuses it.
        unshare -n sh -c 'ip link set lo up && exec "$@"' sh \
            xvfb-run -a -s "-ac -screen 0 1280x1024x24" mono "$XUNIT" Tests.dll -noshadow ${2:+-method "$2"} ;;
    start)
        build
        exec 9>&-
        cd bin
        # The bus's COM port n (board.ini [Control] CommPort) leads to TCP port BASE + n: the
        # hardware stand-in listens there with the example modules until the program exits.
        port=$(( ${B310_COM_TCP_BASE:-47000} + $(sed -n 's/^CommPort=\([0-9]*\).*/\1/p' Settings/Unit0/board.ini | head -n 1) ))
        coproc MODULES { exec mono B310Modules.exe "$port" Settings/B310Modules.txt; }
        trap 'kill $MODULES_PID 2>/dev/null' EXIT
        read -r _ <&"${MODULES[0]}"
        # Under Xvfb a window manager (openbox) activates the windows, as a desktop does.
        if [ -n "${DISPLAY:-}" ]; then mono DORVONIA.exe; else xvfb-run -a sh -c 'openbox & exec mono DORVONIA.exe'; fi ;;
    example)
        build
        exec 9>&-
        file=$(realpath "${2:-bin/SeqExample.xml}")
        cd bin
        # The hardware stand-in answers as unit 0 (base power, digital I/O) where COM1 leads.
        export B310_COM_TCP_BASE=${B310_COM_TCP_BASE:-47100}
        dir=$(mktemp -d)
        echo "unit0=0,4" > "$dir/modules.txt"
        coproc MODULES { exec mono B310Modules.exe $((B310_COM_TCP_BASE + 1)) "$dir/modules.txt"; }
        trap 'kill $MODULES_PID 2>/dev/null; rm -rf "$dir"' EXIT
        read -r _ <&"${MODULES[0]}"
        if [ -n "${DISPLAY:-}" ]; then mono SeqExample.exe "$file"; else xvfb-run -a mono SeqExample.exe "$file"; fi ;;
    *) sed -n '2,7p' "$0"; exit 2 ;;
esac
