#!/usr/bin/env bash
# Builds Ramp8 and its stand-ins, serves the stub update server on 127.0.0.1:8088, and then
#   bash run.sh start   runs Ramp8.exe from its own output folder, as a user does;
#   bash run.sh test    runs the tests.
# Where there is no DISPLAY it runs itself again under Xvfb.
set -eu
cd "$(dirname "$0")"
[ -n "${DISPLAY:-}" ] || exec xvfb-run -a -s "-screen 0 1024x768x24 -noreset" bash "$0" "$@"

dotnet build tests/Ramp8.Tests -nologo -v q
server="nginx -p $PWD/stubs/update-server -c nginx.conf"
$server -s stop 2>/dev/null || true
$server
trap "$server -s stop" EXIT

export MONO_IOMAP=all http_proxy=http://127.0.0.1:8088
export MONO_BROWSER_ENGINE=webkit MONO_PATH=$PWD/stubs/mono-webkit/bin/Debug/net48
export APPDATA=${APPDATA:-$HOME/.config}
case "${1:-start}" in
    start) cd src/bin/Debug/net48 && mono Ramp8.exe ;;
    test) dotnet test tests/Ramp8.Tests --no-build ;;
esac
