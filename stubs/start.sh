#!/usr/bin/env bash
# Starts what a run needs: MariaDB with the database loaded from db/, the SQL Server stand-in (TDS on 127.0.0.1) and the web/mail stand-in.
# Usage: stubs/start.sh [start|stop|reset]   (reset drops the database and loads it anew from db/)
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=${INSIGHT_RUN_DIR:-$ROOT/.run}
SOCK=$RUN/mysqld.sock
DB=${INSIGHT_DB:-Insight} DBUSER=${INSIGHT_DB_USER:-insight} DBPASS=${INSIGHT_DB_PASSWORD:-insight}
TDS_PORT=${INSIGHT_TDS_PORT:-1433}
sql() { mariadb --socket="$SOCK" -uroot "$@"; }
up() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

stop() {
  if [ -f "$RUN/sqlserver.pid" ]; then kill "$(cat "$RUN/sqlserver.pid")" 2>/dev/null || true; rm -f "$RUN/sqlserver.pid"; fi
  if [ -f /tmp/webstub.pid ]; then kill "$(cat /tmp/webstub.pid)" 2>/dev/null || true; rm -f /tmp/webstub.pid; fi
  if mariadb-admin --socket="$SOCK" -uroot ping >/dev/null 2>&1; then mariadb-admin --socket="$SOCK" -uroot shutdown; fi
}

start_mariadb() {
  mkdir -p "$RUN"
  mariadb-admin --socket="$SOCK" -uroot ping >/dev/null 2>&1 && return
  local opts=(--no-defaults --user=root --datadir="$RUN/data" --lower-case-table-names=1
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci)
  [ -d "$RUN/data/mysql" ] || mariadb-install-db "${opts[@]}" --auth-root-authentication-method=socket >"$RUN/install.log" 2>&1
  nohup mariadbd "${opts[@]}" --socket="$SOCK" --skip-networking --pid-file="$RUN/mysqld.pid" --log-error="$RUN/mysqld.log" >/dev/null 2>&1 &
  for _ in $(seq 60); do mariadb-admin --socket="$SOCK" -uroot ping >/dev/null 2>&1 && return; sleep 1; done
  echo "MariaDB did not start, see $RUN/mysqld.log" >&2; exit 1
}

load_db() {
  [ "${1:-}" = reset ] && sql -e "DROP DATABASE IF EXISTS \`$DB\`"
  if [ -z "$(sql -N -e "SHOW DATABASES LIKE '$DB'")" ]; then
    sql -e "CREATE DATABASE \`$DB\`"
    { echo "SET FOREIGN_KEY_CHECKS=0;"; cat "$ROOT"/db/tables/*.sql; echo "SET FOREIGN_KEY_CHECKS=1;"; cat "$ROOT/db/seed.sql"; cat "$ROOT"/db/seed/*.sql 2>/dev/null || true; } | sql "$DB"
  fi
  [ "${1:-}" = reset ] && sql -e "DROP DATABASE IF EXISTS InsightEPOS"
  if [ -z "$(sql -N -e "SHOW DATABASES LIKE 'InsightEPOS'")" ]; then sql -e "CREATE DATABASE InsightEPOS"; cat "$ROOT"/db/epos/*.sql | sql InsightEPOS; fi
  for f in "$ROOT"/db/procedures/*.sql; do sql "$DB" <"$f"; done
  sql -e "CREATE USER IF NOT EXISTS '$DBUSER'@'localhost'; ALTER USER '$DBUSER'@'localhost' IDENTIFIED BY '$DBPASS';
    GRANT ALL ON *.* TO '$DBUSER'@'localhost';"
}

start_sqlserver() {
  up "$TDS_PORT" && return
  dotnet build "$ROOT/stubs/SqlServer/SqlServer.csproj" -c Release -o "$RUN/sqlserver" -nologo -v q >"$RUN/sqlserver-build.log" 2>&1 \
    || { cat "$RUN/sqlserver-build.log" >&2; exit 1; }
  nohup dotnet "$RUN/sqlserver/SqlServerStandIn.dll" "$TDS_PORT" "Server=$SOCK;Protocol=Unix" >"$RUN/sqlserver.log" 2>&1 &
  echo $! >"$RUN/sqlserver.pid"
  for _ in $(seq 60); do up "$TDS_PORT" && return; sleep 1; done
  echo "SQL Server stand-in did not start, see $RUN/sqlserver.log" >&2; exit 1
}

case "${1:-start}" in
  stop) stop ;;
  start|reset) start_mariadb; load_db "${1:-start}"; start_sqlserver; bash "$ROOT/stubs/web-start.sh"
    echo "MariaDB: $SOCK, database $DB; SQL Server stand-in: 127.0.0.1:$TDS_PORT (uid=$DBUSER;pwd=$DBPASS)" ;;
  *) echo "usage: $0 [start|stop|reset]" >&2; exit 2 ;;
esac
