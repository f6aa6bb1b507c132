#!/bin/bash
# Starts PostgreSQL (Debian's cluster, run as user postgres) and the stand-in for Microsoft SQL Server
# on 127.0.0.1:1433 in the background (log: /tmp/sqlserver-standin.log), then waits until it listens.
# Written from the project's callers. Creates the test database quasadex_test.
set -euo pipefail
cd "$(dirname "$0")"
command -v pg_ctlcluster >/dev/null || { apt-get update -qq && apt-get install -y -qq postgresql >/dev/null; }
ver=$(ls /etc/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q online || pg_ctlcluster "$ver" main start
psql_() { (cd /tmp && env -u PGHOST -u PGUSER -u PGPASSWORD su postgres -c "psql -qtAc \"$1\""); }
export PGHOST=127.0.0.1 PGPORT=5432 PGUSER=postgres PGPASSWORD="${PGPASSWORD:-quasadex}"
until psql_ 'SELECT 1' >/dev/null 2>&1; do sleep 1; done
psql_ "ALTER USER postgres PASSWORD '$PGPASSWORD'"
psql_ "SELECT 1 FROM pg_database WHERE datname = 'quasadex_test'" | grep -q 1 || psql_ 'CREATE DATABASE quasadex_test'
dotnet build -nologo -v q >/dev/null
pidfile=/tmp/sqlserver-standin.pid
if [ -f $pidfile ] && kill -0 "$(cat $pidfile)" 2>/dev/null; then kill "$(cat $pidfile)"; sleep 1; fi
nohup dotnet bin/Debug/net10.0/SqlServer.dll --listen "${SQLSERVER_LISTEN:-127.0.0.1:1433}" >/tmp/sqlserver-standin.log 2>&1 &
echo $! > $pidfile
for _ in $(seq 60); do grep -q listening /tmp/sqlserver-standin.log && exit 0; sleep 1; done
cat /tmp/sqlserver-standin.log >&2; exit 1
