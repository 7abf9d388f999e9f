#!/bin/bash
# Builds both update tools and their tests, starts the stand-ins the tests use (three device
# stand-ins, the update site on port 8001, tinyproxy on 8888) and runs all tests under Mono and Xvfb.
set -e
cd "$(dirname "$0")"
dotnet build tests/UpdateTool.Tests -v q -nologo
dotnet build tests/MasterUpdateTool.Tests -v q -nologo
trap 'kill $(jobs -p) 2> /dev/null' EXIT
wait_port() { for i in $(seq 120); do (exec 3<> /dev/tcp/127.0.0.1/$1) 2> /dev/null && return; sleep 0.5; done; echo "port $1 did not open"; exit 1; }
stubs/device/start.sh --urls https://127.0.0.1:5443 --clockOffset 300 --users admin:admin:admin,viewer:viewer: > /dev/null & wait_port 5443
stubs/device/start.sh --urls https://127.0.0.1:5444 --installSeconds 2 > /dev/null & wait_port 5444
stubs/device/start.sh --urls https://127.0.0.1:5445 --installSeconds 30 > /dev/null & wait_port 5445
python3 -m http.server 8001 --bind 127.0.0.1 --directory stubs/update-site > /dev/null 2>&1 & wait_port 8001
printf 'Port 8888\nListen 127.0.0.1\nTimeout 60\nAllow 127.0.0.1\n' > tests/MasterUpdateTool.Tests/bin/tinyproxy.conf
tinyproxy -d -c tests/MasterUpdateTool.Tests/bin/tinyproxy.conf > /dev/null 2>&1 & wait_port 8888
MONO_IOMAP=all xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe \
  tests/UpdateTool.Tests/bin/Debug/net48/UpdateTool.Tests.dll tests/MasterUpdateTool.Tests/bin/Debug/net48/MasterUpdateTool.Tests.dll -noshadow
