#!/usr/bin/env bash
# bash run.sh test    installs what is missing, builds everything and runs the tests
# bash run.sh start   builds and starts the program against the stand-in desk server
set -euo pipefail
cd "$(dirname "$0")"

missing=""
for package in mono-runtime mono-devel libmono-system-windows-forms4.0-cil libmono-system-net-http4.0-cil libgdiplus xvfb gcc; do
    dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends $missing >/dev/null
fi

gcc -shared -fPIC -o stubs/user32/libuser32.so stubs/user32/user32.c
dotnet build -nologo -v q stubs/DeskServer
export LD_LIBRARY_PATH="$PWD/stubs/user32${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"

children=""
trap 'kill $children 2>/dev/null || true' EXIT
if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:$((90 + RANDOM % 100))
    Xvfb "$DISPLAY" -screen 0 1280x800x24 >/dev/null 2>&1 &
    children="$children $!"
    sleep 1
fi

case "${1:-}" in
test)
    dotnet build -nologo -v q tests
    runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
    # The tests keep the client's code and the folder dialog's files in a home of their own.
    status=0
    log=$(mktemp)
    HOME=$(mktemp -d) mono "$runner" tests/bin/Debug/net48/evlano.Tests.dll -parallel none -noshadow | tee "$log" || status=$?
    sed -n 's/.*Total: \([0-9]*\), Errors: [0-9]*, Failed: \([0-9]*\).*/\1 \2/p' "$log" |
        awk '{ print "tests: " ($1 - $2) " passed, " $2 " failed" }'
    exit $status
    ;;
start)
    dotnet build -nologo -v q src
    port=${EVLANO_PORT:-8585}
    downloads=$(mktemp -d)
    dotnet stubs/DeskServer/bin/Debug/net10.0/DeskServer.dll "$port" "$downloads" &
    children="$children $!"
    until (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null; do sleep 0.2; done
    export EVLANO_SERVER=http://127.0.0.1:$port EVLANO_WEB=http://127.0.0.1:$port
    mono src/bin/Debug/net48/evlano.exe
    ;;
*)
    echo "usage: bash run.sh test|start" >&2
    exit 2
    ;;
esac
