#!/usr/bin/env bash
# Builds the game, its stand-ins, the scripts (bin/Scripts.dll) and the tests, then runs the tests under mono in a virtual X display.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build 002_Tortevik/tests/Tortevik.Tests.vbproj -c Release -nologo -v q
dotnet build 001_Tortevik/src/Scripts.csproj -c Release -nologo -v q
MONO_IOMAP=all xvfb-run -a mono bin/xunit.console.exe bin/Tortevik.Tests.dll -noappdomain
