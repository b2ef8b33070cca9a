#!/usr/bin/env bash
# Builds the game, its stand-ins, the scripts (bin/Scripts.dll) and the tests, then runs the tests under mono in a virtual X display.
set -euo pipefail
cd "$(dirname "$0")"
# The game names its files with Windows paths; mono maps them, as when the game is started.
export MONO_IOMAP=all
# The scripts first: the tests load the Scripts.dll beside them.
dotnet build 001_Tortevik/src/Scripts.csproj -c Release -nologo -v q
dotnet build 002_Tortevik/tests/Tortevik.Tests.vbproj -c Release -nologo -v q
xvfb-run -a mono bin/xunit.console.exe bin/Tortevik.Tests.dll -noappdomain
