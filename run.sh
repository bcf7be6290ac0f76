#!/usr/bin/env bash
# Builds Ramp8 and its stand-ins, serves the stub update server www.updates.example on 127.0.0.1:443, and then
#   bash run.sh start   runs Ramp8.exe from its own output folder, as a user does;
#   bash run.sh test    runs the tests.
# Where there is no DISPLAY it runs itself again under Xvfb, and where /etc/hosts does not name
# www.updates.example, in a mount namespace of its own whose /etc/hosts points it at 127.0.0.1.
set -eu
cd "$(dirname "$0")"
[ -n "${DISPLAY:-}" ] || exec xvfb-run -a -s "-screen 0 1024x768x24 -noreset" bash "$0" "$@"
local=stubs/update-server/local
mkdir -p $local
if ! grep -q www.updates.example /etc/hosts; then
    { cat /etc/hosts; echo "127.0.0.1 www.updates.example"; } > $local/hosts
    exec unshare --mount sh -c 'mount --bind "$0" /etc/hosts && exec bash run.sh "$@"' $local/hosts "$@"
fi

dotnet build tests/Ramp8.Tests -nologo -v q
export XDG_CONFIG_HOME=$PWD/$local
rm -rf $local/.mono
openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=www.updates.example \
    -addext subjectAltName=DNS:www.updates.example -keyout $local/key.pem -out $local/cert.pem 2>/dev/null
cert-sync --quiet --user $local/cert.pem
server="nginx -p $PWD/stubs/update-server -c nginx.conf"
$server -s stop 2>/dev/null || true
$server
trap "$server -s stop" EXIT

export MONO_IOMAP=all
export MONO_BROWSER_ENGINE=webkit MONO_PATH=$PWD/stubs/mono-webkit/bin/Debug/net48
export APPDATA=${APPDATA:-$HOME/.config}
case "${1:-start}" in
    start) cd src/bin/Debug/net48 && mono Ramp8.exe ;;
    test) dotnet test tests/Ramp8.Tests --no-build ;;
esac
