#!/usr/bin/env bash
# Builds the program and its tests, starts the SQL Server stand-in, and runs the tests under Mono
# (under Xvfb with a window manager where there is no display). Ends with "N passed, N failed".
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$root/tests/iPMs.Tests/iPMs.Tests.vbproj" -nologo -v q
bash "$root/stubs/sqlserver.sh"
export MONO_IOMAP=all LANG=en_GB.UTF-8
cd "$root/tests/iPMs.Tests/bin/Debug/net48"
# A modal dialog nobody answers would hold the run: it ends after ten minutes.
timeout 600 bash "$root/stubs/display.sh" mono iPMs.Tests.exe
