#!/usr/bin/env bash
# A throwaway MariaDB server for StockReports: its own data folder, 127.0.0.1 and a port of its own,
# lower_case_table_names=1 and utf8mb4, with database stockreports loaded from db/schema.sql.
#   db/mariadb.sh start          start it (a new, empty database each time)
#   db/mariadb.sh stop           stop it
#   db/mariadb.sh run CMD ...    start it, run CMD with STOCKREPORTS_DB set, stop it; exits as CMD does
# MARIADB_PORT (default 3407) and MARIADB_DIR choose the port and the data folder.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
port=${MARIADB_PORT:-3407}
dir=${MARIADB_DIR:-/tmp/stockreports-mariadb-$port}
user=$(id -un)
export STOCKREPORTS_DB="Server=127.0.0.1;Port=$port;Database=stockreports;Uid=stock;Pwd=stock;CharSet=utf8mb4"
opts=(--no-defaults --datadir="$dir/data" --lower-case-table-names=1 --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci)
client() { mariadb -uroot --socket="$dir/sock" "$@"; }

start() {
  if [ ! -x /usr/sbin/mariadbd ]; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
  fi
  stop
  rm -rf "$dir" && mkdir -p "$dir"
  mariadb-install-db "${opts[@]}" --user="$user" --auth-root-authentication-method=normal >"$dir/install.log" 2>&1
  /usr/sbin/mariadbd "${opts[@]}" --user="$user" --socket="$dir/sock" --pid-file="$dir/pid" \
    --port="$port" --bind-address=127.0.0.1 --skip-name-resolve --log-error="$dir/error.log" &
  for _ in $(seq 60); do client -e "select 1" >/dev/null 2>&1 && break; sleep 1; done
  client -e "CREATE DATABASE stockreports; CREATE USER 'stock'@'%' IDENTIFIED BY 'stock'; GRANT ALL ON stockreports.* TO 'stock'@'%';"
  client stockreports <"$here/schema.sql"
  echo "MariaDB on 127.0.0.1:$port; STOCKREPORTS_DB=\"$STOCKREPORTS_DB\""
}

stop() {
  [ -f "$dir/pid" ] || return 0
  local pid; pid=$(cat "$dir/pid")
  kill "$pid" 2>/dev/null || true
  while kill -0 "$pid" 2>/dev/null; do sleep 0.5; done
  rm -f "$dir/pid"
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  run) shift; start; rc=0; "$@" || rc=$?; stop; exit $rc ;;
  *) echo "usage: $0 start | stop | run COMMAND..." >&2; exit 2 ;;
esac
