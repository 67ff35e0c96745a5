#!/bin/bash
# Starts the SQL Server stand-in: PostgreSQL (Debian's) with a fresh database, then the TDS
# stand-in in the background on 127.0.0.1:$SQLSERVER_STANDIN_PORT with the schema loaded.
# Returns when it answers.
set -e
cd "$(dirname "$0")"
PORT=${SQLSERVER_STANDIN_PORT:-14330}
DB=sentotfennobex
if ! command -v pg_ctlcluster >/dev/null || [ -z "$(pg_lsclusters -h 2>/dev/null)" ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql >/dev/null
fi
read -r VER CLUSTER _ <<<"$(pg_lsclusters -h | head -1)"
pg_ctlcluster "$VER" "$CLUSTER" start 2>/dev/null || true
until runuser -u postgres -- psql -qAtc "select 1" >/dev/null 2>&1; do sleep 0.5; done
runuser -u postgres -- psql -qAtc "select 1 from pg_roles where rolname='root'" | grep -q 1 \
    || runuser -u postgres -- psql -qc "create role root superuser login"
if [ -f /tmp/sqlserver-standin.pid ]; then kill "$(cat /tmp/sqlserver-standin.pid)" 2>/dev/null || true; sleep 0.5; fi
runuser -u postgres -- psql -qc "drop database if exists $DB with (force)" -c "create database $DB"
dotnet build -c Release -o /tmp/sqlserver-standin -v q --nologo SqlServerStandIn.vbproj >/tmp/sqlserver-standin.build.log \
    || { cat /tmp/sqlserver-standin.build.log; exit 1; }
SQLSERVER_STANDIN_PORT=$PORT nohup dotnet /tmp/sqlserver-standin/SqlServerStandIn.dll ../../src/Schema.sql \
    >/tmp/sqlserver-standin.log 2>&1 &
echo $! >/tmp/sqlserver-standin.pid
for _ in $(seq 1 120); do
    if (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null; then echo "SQL Server stand-in on 127.0.0.1:$PORT"; exit 0; fi
    kill -0 "$(cat /tmp/sqlserver-standin.pid)" 2>/dev/null || break
    sleep 0.5
done
cat /tmp/sqlserver-standin.log; exit 1
