#!/bin/bash
# Builds UpdateTool, puts the stand-in packages beside it, starts the device stand-in on
# https://127.0.0.1:443 (its options from DEVICE_OPTIONS) and runs UpdateTool in its own folder,
# where TargetList.json lies. Arguments go to UpdateTool; default: 127.0.0.1 (asks for user and password).
set -e
cd "$(dirname "$0")"
dotnet build src/UpdateTool/UpdateTool.csproj -v q -nologo > /dev/null
bin=src/UpdateTool/bin/Debug/net48
cp stubs/device/packages/*.snap "$bin/"
stubs/device/start.sh $DEVICE_OPTIONS &
trap 'kill $(jobs -p) 2> /dev/null' EXIT
for i in $(seq 120); do (exec 3<> /dev/tcp/127.0.0.1/443) 2> /dev/null && break; sleep 0.5; done
cd "$bin" && mono UpdateTool.exe "${@:-127.0.0.1}"
