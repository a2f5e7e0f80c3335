#!/usr/bin/env bash
# Starts the SQL Server stand-in: PostgreSQL in .pgdata/ (port 5433) and the TDS server on 127.0.0.1:1433;
# a new database gets db/schema.sql, db/datos.sql and db/procedimientos.sql.
# Usage: start.sh [start|stop|reset]   (reset = stop, drop the database, start on a fresh one)
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "$here/../.." && pwd)
data="$root/.pgdata"
pgport=${STANDIN_PGPORT:-5433}
port=${SQLSERVER_PORT:-1433}
pgbin=$(ls -d /usr/lib/postgresql/*/bin 2>/dev/null | sort -V | tail -1)
dll="$here/bin/SqlServer.dll"
export SQLSERVER_PG="Host=127.0.0.1;Port=$pgport;Username=postgres;Database=integracioncontable"
export SQLSERVER_PORT=$port

as_pg() { if [ "$(id -u)" = 0 ]; then (cd / && runuser -u postgres -- "$@"); else "$@"; fi; }
answers() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
standin_pid() { [ -f "$data/standin.pid" ] && kill -0 "$(cat "$data/standin.pid")" 2>/dev/null && cat "$data/standin.pid"; }

# PostgreSQL's files go in .pgdata/db, or under /tmp when the postgres user cannot reach the checkout.
pgdata="$data/db"
if [ "$(id -u)" = 0 ] && ! as_pg test -x "$root"; then
  pgdata="/tmp/standin-pgdata-$(echo "$root" | md5sum | cut -c1-8)"
fi

stop() {
  if pid=$(standin_pid); then kill "$pid"; rm -f "$data/standin.pid"; fi
  if [ -f "$pgdata/postmaster.pid" ]; then as_pg "$pgbin/pg_ctl" -D "$pgdata" -m fast stop >/dev/null || true; fi
}

start() {
  mkdir -p "$data"
  if [ ! -f "$dll" ] || [ -n "$(find "$here" -maxdepth 1 \( -name '*.cs' -o -name '*.sql' -o -name '*.csproj' \) -newer "$dll")" ]; then
    dotnet build "$here/SqlServer.csproj" -nologo -v q >"$data/build.log" 2>&1 || { cat "$data/build.log" >&2; return 1; }
  fi
  if [ ! -f "$pgdata/PG_VERSION" ]; then
    rm -rf "$pgdata"; mkdir -p "$pgdata"
    if [ "$(id -u)" = 0 ]; then chown postgres "$pgdata"; [ "$pgdata" = "$data/db" ] && chown postgres "$data"; fi
    as_pg "$pgbin/initdb" -D "$pgdata" -U postgres --auth=trust --encoding=UTF8 --locale=C.UTF-8 \
      --locale-provider=icu --icu-locale=und >"$data/initdb.log"
  fi
  if ! as_pg "$pgbin/pg_ctl" -D "$pgdata" status >/dev/null 2>&1; then
    as_pg "$pgbin/pg_ctl" -D "$pgdata" -l "$pgdata/postgres.log" -w \
      -o "-p $pgport -c listen_addresses=127.0.0.1 -k $pgdata" start >/dev/null
  fi
  if [ -z "$(standin_pid || true)" ]; then
    if [ ! -f "$pgdata/standin.loaded" ]; then
      as_pg "$pgbin/dropdb" -h 127.0.0.1 -p "$pgport" -U postgres --if-exists integracioncontable 2>/dev/null
      as_pg "$pgbin/createdb" -h 127.0.0.1 -p "$pgport" -U postgres integracioncontable
      local files=("$root/db/schema.sql" "$root/db/datos.sql")
      [ -f "$root/db/procedimientos.sql" ] && files+=("$root/db/procedimientos.sql")
      dotnet "$dll" --load "${files[@]}"
      touch "$pgdata/standin.loaded"
    fi
    nohup dotnet "$dll" >"$data/standin.log" 2>&1 &
    echo $! >"$data/standin.pid"
  fi
  for _ in $(seq 1 120); do answers "$port" && { echo "SQL Server stand-in on 127.0.0.1:$port"; return 0; }; sleep 0.5; done
  echo "the stand-in did not answer on port $port; see $data/standin.log" >&2
  return 1
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  reset) stop; rm -rf "$data" "$pgdata"; start ;;
  *) echo "usage: $0 [start|stop|reset]" >&2; exit 2 ;;
esac
