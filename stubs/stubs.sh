#!/usr/bin/env bash
# Starts what the program talks to in place of the real servers: MariaDB with db/schema.sql and
# the SiloFunctions service stand-in, in the background. `stubs.sh stop` ends what it started.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
work=$top/work
mkdir -p "$work"

stop() {
  [ -f "$work/pids" ] && kill $(cat "$work/pids") 2>/dev/null || true
  rm -f "$work/pids"
  if [ -f "$work/mariadb.started" ]; then service mariadb stop >/dev/null; rm -f "$work/mariadb.started"; fi
}

wait_port() {
  for _ in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return; sleep 0.2; done
  echo "nothing answers on port $1" >&2; return 1
}

start() {
  [ -f "$work/pids" ] && kill $(cat "$work/pids") 2>/dev/null || true
  dotnet build -nologo -v q "$top/stubs/SiloFunctions/SiloFunctions.vbproj" >/dev/null
  if ! mariadb-admin ping >/dev/null 2>&1; then service mariadb start >/dev/null; touch "$work/mariadb.started"; fi
  mariadb -e "CREATE DATABASE IF NOT EXISTS ReportScheduling;
    CREATE USER IF NOT EXISTS 'reports'@'localhost' IDENTIFIED BY 'reports';
    CREATE USER IF NOT EXISTS 'reports'@'127.0.0.1' IDENTIFIED BY 'reports';
    GRANT ALL ON ReportScheduling.* TO 'reports'@'localhost', 'reports'@'127.0.0.1';"
  mariadb ReportScheduling < "$top/db/schema.sql"
  mono "$top/stubs/SiloFunctions/bin/Debug/net48/SiloFunctions.exe" > "$work/service.log" 2>&1 &
  echo $! > "$work/pids"
  wait_port 8081
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: stubs.sh [start|stop]" >&2; exit 2 ;;
esac
