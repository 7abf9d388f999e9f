#!/bin/bash
# Serves this update site on http://127.0.0.1:8000, starts tinyproxy on 127.0.0.1:8888, lays out an
# application folder that it updates (default /tmp/master-app; the running "application" is a copy
# of sleep named SampleApp), and starts the master update tool with its three arguments. In 設定,
# point the URL at http://127.0.0.1:8000 or the shared folder at this folder.
set -e
here=$(cd "$(dirname "$0")" && pwd)
app=${1:-/tmp/master-app}
dotnet build "$here/../../src/App.vbproj" -v q -nologo > /dev/null
mkdir -p "$app"
[ -f "$app/Master.dat" ] || printf '1.0\nmaster data, edition 1\n' > "$app/Master.dat"
[ -f "$app/Dict.dat" ] || printf '3.0\ndictionary, edition 3.0\n' > "$app/Dict.dat"
[ -f "$app/Readme.txt" ] || printf '1.0\nreadme, edition 1\n' > "$app/Readme.txt"
cp /bin/sleep "$app/SampleApp"
"$app/SampleApp" 86400 &
python3 -m http.server 8000 --bind 127.0.0.1 --directory "$here" > /dev/null 2>&1 &
conf=$(mktemp)
printf 'Port 8888\nListen 127.0.0.1\nAllow 127.0.0.1\n' > "$conf"
tinyproxy -d -c "$conf" > /dev/null 2>&1 &
trap 'kill $(jobs -p) 2> /dev/null' EXIT
MONO_IOMAP=all mono "$here/../../src/bin/Debug/net48/App.exe" SampleApp.exe "$app" サンプルアプリ
