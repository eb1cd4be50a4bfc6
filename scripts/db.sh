#!/bin/bash
# Starts (or stops) the database the project runs on: PostgreSQL plus the SQL Server stand-in
# (stubs/SqlServer), a TDS endpoint on 127.0.0.1:1433 that runs the project's T-SQL on PostgreSQL.
# Usage: scripts/db.sh [start|stop|status|reset]   (idempotent; reset = empty database, schema files reloaded)
# Logs: .run/sqlserver.log (stand-in, schema loading), $PGDATA/server.log (PostgreSQL).
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/.run
# Outside the work tree, so that user postgres can reach it wherever the tree lies; one per tree.
PGDATA=${PGDATA:-/tmp/alrotix-pg-$(echo "$ROOT" | md5sum | cut -c1-8)}
PGPORT=5433
TDSPORT=${TDSPORT:-1433}
PIDFILE=$RUN/sqlserver.pid
LOG=$RUN/sqlserver.log
PGBIN=$(ls -d /usr/lib/postgresql/*/bin 2>/dev/null | sort -V | tail -1)
if [ -z "$PGBIN" ] || [ ! -x "$PGBIN/pg_ctl" ]; then PGBIN=$(dirname "$(command -v pg_ctl)"); fi
aspg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
listening() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }

stop() {
  if [ -f "$PIDFILE" ] && kill -0 "$(cat "$PIDFILE")" 2>/dev/null; then kill "$(cat "$PIDFILE")"; fi
  rm -f "$PIDFILE"
  if [ -f "$PGDATA/postmaster.pid" ]; then aspg "$PGBIN/pg_ctl" -D "$PGDATA" -m fast -w stop >/dev/null || true; fi
}

start() {
  mkdir -p "$RUN"
  if [ ! -f "$PGDATA/PG_VERSION" ]; then
    mkdir -p "$PGDATA"; [ "$(id -u)" = 0 ] && chown -R postgres "$PGDATA"; chmod 700 "$PGDATA"
    aspg "$PGBIN/initdb" -D "$PGDATA" -U postgres -E UTF8 --locale=C.UTF-8 --auth=trust >"$RUN/initdb.log"
  fi
  [ "$(id -u)" = 0 ] && chown -R postgres "$PGDATA"
  if ! aspg "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null 2>&1; then
    aspg "$PGBIN/pg_ctl" -D "$PGDATA" -w -l "$PGDATA/server.log" \
      -o "-c listen_addresses=127.0.0.1 -p $PGPORT -k /tmp" start >/dev/null
  fi
  if ! aspg "$PGBIN/psql" -h 127.0.0.1 -p $PGPORT -U postgres -d postgres -Atc "select 1 from pg_database where datname='alrotix'" | grep -q 1; then
    aspg "$PGBIN/createdb" -h 127.0.0.1 -p $PGPORT -U postgres alrotix
  fi
  if ! listening "$TDSPORT"; then
    dotnet build "$ROOT/stubs/SqlServer/SqlServer.csproj" -c Release -nologo -v q -o "$RUN/sqlserver-bin" >"$RUN/build.log" 2>&1 \
      || { cat "$RUN/build.log"; exit 1; }
    nohup dotnet "$RUN/sqlserver-bin/SqlServer.dll" --port "$TDSPORT" \
      --pg "Host=127.0.0.1;Port=$PGPORT;Username=postgres;Database=alrotix" \
      --load "$ROOT/001_alrotix/sql" >>"$LOG" 2>&1 </dev/null &
    echo $! >"$PIDFILE"
    for i in $(seq 1 600); do
      listening "$TDSPORT" && break
      kill -0 "$(cat "$PIDFILE")" 2>/dev/null || { tail -20 "$LOG"; exit 1; }
      sleep 0.2
    done
    listening "$TDSPORT" || { echo "stand-in did not start"; tail -20 "$LOG"; exit 1; }
  fi
  echo "db: PostgreSQL on 127.0.0.1:$PGPORT, SQL Server stand-in on 127.0.0.1:$TDSPORT"
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  reset) stop; rm -rf "$PGDATA"; start ;;   # a fresh database, schema files loaded anew
  status) listening "$TDSPORT" && echo up || echo down ;;
  *) echo "usage: $0 [start|stop|status|reset]"; exit 2 ;;
esac
