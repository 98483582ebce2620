#!/bin/bash
# Builds everything and runs the tests under Xvfb with a tray and the LCore stand-in, in a home folder of their own.
set -e
cd "$(dirname "$0")/.."
dotnet build tests -c Release -nologo -v q
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export HOME="$(mktemp -d)"
sh stubs/LCore.sh & lcore=$!
trap 'kill $lcore' EXIT
xvfb-run -a bash -c "trayer & sleep 1; mono '$runner' tests/bin/Release/net48/Tests.dll -noappdomain"
