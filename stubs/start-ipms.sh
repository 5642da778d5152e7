#!/usr/bin/env bash
# Starts the program as a user runs it here: builds it, starts the SQL Server stand-in, points the
# Options row iPMsIP at this machine where the row is missing (the code's own default belongs to the
# hospital's network; an address saved with File > I/P stays), then runs iPMs.exe under Mono, under
# Xvfb with a window manager where there is no display.
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$root/src/iPMs.vbproj" -nologo -v q >/dev/null
bash "$root/stubs/sqlserver.sh"
PGPASSWORD=ipms psql -h 127.0.0.1 -U ipms -d ipms -qc "INSERT INTO options (description, contents, username) SELECT 'iPMsIP', '127.0.0.1', '' WHERE NOT EXISTS (SELECT 1 FROM options WHERE description = 'iPMsIP')"
export MONO_IOMAP=all LANG=en_GB.UTF-8
cd "$root/src/bin/Debug/net48"
exec bash "$root/stubs/display.sh" mono iPMs.exe
