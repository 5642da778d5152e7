#!/usr/bin/env bash
# Builds the program and its tests, starts the SQL Server stand-in, and runs the tests under Mono
# (under Xvfb where there is no display). Ends with "N passed, N failed".
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$root/tests/iPMs.Tests/iPMs.Tests.vbproj" -nologo -v q
bash "$root/stubs/sqlserver.sh"
export MONO_IOMAP=all LANG=en_GB.UTF-8
cd "$root/tests/iPMs.Tests/bin/Debug/net48"
# A modal dialog nobody answers would hold the run: it ends after ten minutes.
if [ -n "$DISPLAY" ]; then timeout 600 mono iPMs.Tests.exe; else timeout 600 xvfb-run -a mono iPMs.Tests.exe; fi
