#!/bin/bash
# Stand-in for Microsoft SQL Server: starts/stops a PostgreSQL cluster of its own and the TDS
# listener (SqlServer.vbproj) that translates T-SQL batches and runs them on it.
#
#   sqlserver.sh start [catalog=file.sql ...]   start PostgreSQL and the listener (if not running),
#                                               then (re)load each named catalog from its files
#   sqlserver.sh stop                           stop the listener and PostgreSQL
#   sqlserver.sh status
#
# Catalogs: every SQL Server database (catalog) is a schema of one PostgreSQL database. The first
# file named for a catalog on a start drops and re-creates that catalog, then the files are loaded in
# order: a file ending in .pg.sql is PostgreSQL and runs as it is (the stored procedures/functions the
# code calls, written as PostgreSQL functions whose OUT arguments are the procedure's OUTPUT
# parameters); any other file is T-SQL (tables, views, data; batches split on GO lines) and goes
# through the listener's translation.
#
# Settings (environment): SQLSERVER_PORT (TDS port, 1433), SQLSERVER_PASSWORD (password of the login
# "sa", default "sa"), SQLSERVER_DIR (cluster, logs; default /tmp/sqlserver-standin),
# SQLSERVER_PGPORT (PostgreSQL port on 127.0.0.1, 54320), SQLSERVER_PGUSER (the ordinary user that
# runs PostgreSQL when started as root; default postgres).
set -e
HERE="$(cd "$(dirname "$0")" && pwd)"
PORT="${SQLSERVER_PORT:-1433}"
DIR="${SQLSERVER_DIR:-/tmp/sqlserver-standin}"
PGPORT="${SQLSERVER_PGPORT:-54320}"
PGUSER_OS="${SQLSERVER_PGUSER:-postgres}"
export SQLSERVER_PASSWORD="${SQLSERVER_PASSWORD:-sa}"
PGBIN="$(ls -d /usr/lib/postgresql/*/bin 2>/dev/null | sort -V | tail -1)"
DATA="$DIR/pgdata"
DLL="$HERE/bin/SqlServer.dll"
export SQLSERVER_PGCONN="Host=127.0.0.1;Port=$PGPORT;Username=postgres;Database=sqlserver;Pooling=true;Maximum Pool Size=200;Timeout=15"

as_pg() {
  if [ "$(id -u)" = 0 ]; then runuser -u "$PGUSER_OS" -- "$@"; else "$@"; fi
}

pg_start() {
  mkdir -p "$DIR"
  if [ "$(id -u)" = 0 ]; then chown "$PGUSER_OS" "$DIR"; fi
  if [ ! -s "$DATA/PG_VERSION" ]; then
    as_pg "$PGBIN/initdb" -D "$DATA" -U postgres -A trust -E UTF8 --locale=C.UTF-8 >"$DIR/initdb.log" 2>&1 \
      || as_pg "$PGBIN/initdb" -D "$DATA" -U postgres -A trust -E UTF8 --locale=C >"$DIR/initdb.log" 2>&1
  fi
  if ! as_pg "$PGBIN/pg_ctl" -D "$DATA" status >/dev/null 2>&1; then
    as_pg "$PGBIN/pg_ctl" -D "$DATA" -w -t 60 -l "$DIR/postgres.log" \
      -o "-c listen_addresses=127.0.0.1 -p $PGPORT -k $DATA -c max_connections=300 -c fsync=off -c synchronous_commit=off -c full_page_writes=off -c DateStyle=ISO,MDY" start >/dev/null
  fi
  as_pg "$PGBIN/psql" -h 127.0.0.1 -p "$PGPORT" -U postgres -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname='sqlserver'" | grep -q 1 \
    || as_pg "$PGBIN/psql" -h 127.0.0.1 -p "$PGPORT" -U postgres -d postgres -qc "CREATE DATABASE sqlserver" >/dev/null
}

listener_up() { (exec 3<>/dev/tcp/127.0.0.1/"$PORT") 2>/dev/null; }

build() {
  exec 9>/tmp/sqlserver-standin-build.lock
  flock 9
  if [ ! -f "$DLL" ] || [ -n "$(find "$HERE" -maxdepth 1 \( -name '*.vb' -o -name '*.vbproj' -o -name '*.sql' \) -newer "$DLL")" ]; then
    dotnet build "$HERE/SqlServer.vbproj" -c Release -o "$HERE/bin" -nologo -v q >"$DIR/build.log" 2>&1 \
      || { cat "$DIR/build.log"; exit 1; }
  fi
  flock -u 9
}

case "$1" in
  start)
    shift
    pg_start
    build
    if listener_up && [ -f "$DIR/listener.pid" ] && [ "$DLL" -nt "$DIR/listener.pid" ]; then
      # a newer build than the running listener: restart it
      kill "$(cat "$DIR/listener.pid")" 2>/dev/null || true
      for i in $(seq 1 50); do listener_up || break; sleep 0.1; done
    fi
    if ! listener_up; then
      nohup dotnet "$DLL" --port "$PORT" </dev/null >>"$DIR/listener.log" 2>&1 9>&- &
      echo $! >"$DIR/listener.pid"
      for i in $(seq 1 150); do listener_up && break; sleep 0.2; done
      listener_up || { echo "listener did not start; see $DIR/listener.log"; tail -20 "$DIR/listener.log"; exit 1; }
    fi
    if [ $# -gt 0 ]; then dotnet "$DLL" --load "$@"; fi
    echo "SQL Server stand-in on 127.0.0.1,$PORT (login sa)"
    ;;
  stop)
    if [ -f "$DIR/listener.pid" ]; then kill "$(cat "$DIR/listener.pid")" 2>/dev/null || true; rm -f "$DIR/listener.pid"; fi
    pkill -f "SqlServer.dll --port $PORT\$" 2>/dev/null || true
    if [ -s "$DATA/PG_VERSION" ]; then as_pg "$PGBIN/pg_ctl" -D "$DATA" -w -m fast stop >/dev/null 2>&1 || true; fi
    ;;
  status)
    listener_up && echo "listener up on $PORT" || echo "listener down"
    as_pg "$PGBIN/pg_ctl" -D "$DATA" status || true
    ;;
  *) echo "usage: $0 start [catalog=file.sql ...] | stop | status"; exit 2 ;;
esac
