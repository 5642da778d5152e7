#!/usr/bin/env bash
# Starts the SQL Server stand-in (stubs/SqlServer): Debian's PostgreSQL (installed where missing), the
# database and role the stand-in uses, then the stand-in itself in the background, which runs
# src/Schema.sql on a new database. Waits until it answers on 127.0.0.1:1433.
set -e
here=$(cd "$(dirname "$0")" && pwd)
if [ -z "$(ls /usr/lib/postgresql 2>/dev/null)" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql >/dev/null
fi
ver=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$ver *main" || pg_createcluster "$ver" main >/dev/null
pg_ctlcluster "$ver" main start >/dev/null 2>&1 || true
sql() { runuser -u postgres -- psql -qtAc "$1"; }
[ "$(sql "SELECT 1 FROM pg_roles WHERE rolname = 'ipms'")" = 1 ] || sql "CREATE ROLE ipms LOGIN PASSWORD 'ipms'"
[ "$(sql "SELECT 1 FROM pg_database WHERE datname = 'ipms'")" = 1 ] || sql "CREATE DATABASE ipms OWNER ipms"
answers() { (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; }
if ! answers; then
  dotnet build "$here/SqlServer/SqlServer.vbproj" -nologo -v q -o "$here/SqlServer/bin/out" >/dev/null
  nohup dotnet "$here/SqlServer/bin/out/SqlServer.dll" "$here/../src/Schema.sql" >/tmp/sqlserver-stand-in.log 2>&1 &
  for i in $(seq 60); do answers && break; sleep 1; done
  answers || { cat /tmp/sqlserver-stand-in.log; exit 1; }
fi
