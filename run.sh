#!/usr/bin/env bash
# The project's commands (see README.md):
#   bash run.sh build          builds every part and the stand-ins in stubs/ into bin/
#   bash run.sh test           builds, then runs the tests (under Xvfb)
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
XUNIT=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe

build() {
    dotnet build B310.slnx -nologo -v q
}

# One build or test run at a time in this tree.
exec 9>"${TMPDIR:-/tmp}/b310-run.lock"; flock 9

case "${1:-}" in
    build) build ;;
    test)
        build
        cd bin
        xvfb-run -a mono "$XUNIT" Tests.dll -noshadow ${2:+-method "$2"} ;;
    *) sed -n '2,5p' "$0"; exit 2 ;;
esac
