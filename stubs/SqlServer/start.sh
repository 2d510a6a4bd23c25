#!/usr/bin/env bash
# SQL Server stand-in: starts a PostgreSQL cluster of its own (Debian's postgresql, under the postgres user when run as
# root) and tds_server.py, the TDS listener on 127.0.0.1:1433 that hands every batch and procedure call on to it.
# It makes the login USER with PASSWORD (default sa / StandIn-Pass1) and its database master. Does nothing when
# already running; "start.sh stop" stops both.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
dir=${SQLSERVER_STANDIN_DIR:-/tmp/sqlserver-standin}
user=${1:-sa} password=${2:-StandIn-Pass1} pgport=${SQLSERVER_STANDIN_PGPORT:-54330}
bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
if [ "$user" = stop ]; then
  [ -f "$dir/tds.pid" ] && kill "$(cat "$dir/tds.pid")" 2>/dev/null || true
  as_pg "$bin/pg_ctl" -D "$dir/pg" -m fast stop >/dev/null 2>&1 || true
  exit 0
fi
if (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then exit 0; fi
mkdir -p "$dir"
[ "$(id -u)" != 0 ] || chown postgres "$dir"
cd "$dir"  # the postgres user may not enter the caller's folder
[ -f "$dir/pg/PG_VERSION" ] || as_pg "$bin/initdb" -D "$dir/pg" -U postgres --auth-local=trust --auth-host=scram-sha-256 >/dev/null
as_pg "$bin/pg_ctl" -D "$dir/pg" status >/dev/null 2>&1 ||
  as_pg "$bin/pg_ctl" -D "$dir/pg" -l "$dir/pg/log" -w -o "-p $pgport -k $dir -c listen_addresses=127.0.0.1" start >/dev/null
psql() { as_pg "$bin/psql" -h "$dir" -p "$pgport" -U postgres -qtA -v ON_ERROR_STOP=1 "$@"; }
psql -v u="$user" -v p="$password" <<'SQL'
SELECT format('CREATE ROLE %I LOGIN', :'u') WHERE NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = :'u') \gexec
ALTER ROLE :"u" PASSWORD :'p';
SELECT 'CREATE DATABASE master OWNER ' || quote_ident(:'u') WHERE NOT EXISTS (SELECT 1 FROM pg_database WHERE datname = 'master') \gexec
SQL
PGHOST=127.0.0.1 PGPORT=$pgport nohup /usr/bin/python3 "$here/tds_server.py" >"$dir/tds.log" 2>&1 &
echo $! >"$dir/tds.pid"
for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && exit 0; sleep 0.2; done
echo "SQL Server stand-in did not start; see $dir/tds.log" >&2; exit 1
