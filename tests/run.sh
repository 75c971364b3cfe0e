#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under mono, on an X display made by
# xvfb-run with openbox as the window manager (window activation needs one).
set -eu
cd "$(dirname "$0")/.."
dotnet build tests/DataNetwork.Tests -c Release -nologo -v q
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
xvfb-run -a bash -c 'openbox >/dev/null 2>&1 & sleep 1; mono "$0" tests/DataNetwork.Tests/bin/Release/net48/DataNetwork.Tests.dll -noshadow; rc=$?; kill %1; exit $rc' "$runner"
