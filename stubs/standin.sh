#!/bin/bash
# Starts what the library needs in place of SQL Server, as root on a new machine: PostgreSQL (as
# the postgres user, with a data directory of its own), the UTF8 database zerodb loaded from
# sql/ZeroDb.sql, the host names dbhost.example and dbserver.example on 127.0.0.1, and the SQL
# Server stand-in (stubs/TdsServer.vb) on 127.0.0.1:1433. `standin.sh stop` stops what it started.
set -e
cd "$(dirname "$0")/.."
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
DATA=/var/tmp/gongwen-pg
RUN=/var/tmp/gongwen-standin
pg() { su postgres -c "$*"; }

[ -f $RUN.pid ] && kill "$(cat $RUN.pid)" 2>/dev/null && sleep 1
rm -f $RUN.pid
if [ "$1" = stop ]; then
    pg "$PGBIN/pg_ctl -D $DATA -m fast stop" >/dev/null 2>&1 || true
    exit 0
fi

[ -z "$(tail -c1 /etc/hosts)" ] || echo >> /etc/hosts
grep -q "dbhost.example dbserver.example" /etc/hosts || echo "127.0.0.1 dbhost.example dbserver.example" >> /etc/hosts

if [ ! -f $DATA/PG_VERSION ]; then
    mkdir -p $DATA && chown postgres $DATA
    pg "$PGBIN/initdb -D $DATA -E UTF8 --locale=C.UTF-8 -A trust" >/dev/null
fi
pg "$PGBIN/pg_ctl -D $DATA -o \"-p 5433 -k /tmp -c listen_addresses=127.0.0.1\" -l $DATA/log -w status" >/dev/null \
    || pg "$PGBIN/pg_ctl -D $DATA -o \"-p 5433 -k /tmp -c listen_addresses=127.0.0.1\" -l $DATA/log -w start" >/dev/null
export PGHOST=127.0.0.1 PGPORT=5433 PGUSER=postgres PGCLIENTENCODING=UTF8
PGOPTIONS="-c client_min_messages=warning" dropdb --if-exists zerodb
createdb -E UTF8 -T template0 zerodb
psql -q -v ON_ERROR_STOP=1 -d zerodb -f sql/ZeroDb.sql

dotnet build stubs -c Release -o $RUN -v q -nologo >/dev/null
nohup dotnet $RUN/SqlServerStandIn.dll "Host=127.0.0.1;Port=5433;Username=postgres" > $RUN.log 2>&1 &
echo $! > $RUN.pid
for i in $(seq 60); do
    (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && exit 0
    sleep 1
done
echo "the stand-in did not start, see $RUN.log" >&2
exit 1
