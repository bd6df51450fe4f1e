#!/usr/bin/env bash
# Starts what the program talks to in place of the real servers, in the background: MariaDB with
# db/schema.sql, the SiloFunctions service stand-in and an SMTP receiver (Debian's aiosmtpd) that
# writes each mail into the maildir work/mail. It also builds the stand-in for the two Windows calls.
# `stubs.sh stop` ends what it started; `stubs.sh run` starts it all, runs the built program in the
# folder work/ until a key is pressed, then stops it all again.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
work=$top/work
mkdir -p "$work"

end_started() {
  [ -f "$work/pids" ] && kill $(cat "$work/pids") 2>/dev/null || true
  rm -f "$work/pids"
}

stop() {
  end_started
  if [ -f "$work/mariadb.started" ]; then service mariadb stop >/dev/null; rm -f "$work/mariadb.started"; fi
}

wait_port() {
  for _ in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return; sleep 0.2; done
  echo "nothing answers on port $1" >&2; return 1
}

start() {
  end_started
  gcc -shared -fPIC -Wl,-soname,libuser32.so -o "$top/stubs/win32/libuser32.so" "$top/stubs/win32/win32.c"
  dotnet build -nologo -v q "$top/stubs/SiloFunctions/SiloFunctions.vbproj" >/dev/null
  if ! mariadb-admin ping >/dev/null 2>&1; then service mariadb start >/dev/null; touch "$work/mariadb.started"; fi
  mariadb -e "CREATE DATABASE IF NOT EXISTS ReportScheduling;
    CREATE USER IF NOT EXISTS 'reports'@'localhost' IDENTIFIED BY 'reports';
    CREATE USER IF NOT EXISTS 'reports'@'127.0.0.1' IDENTIFIED BY 'reports';
    GRANT ALL ON ReportScheduling.* TO 'reports'@'localhost', 'reports'@'127.0.0.1';"
  mariadb ReportScheduling < "$top/db/schema.sql"
  mono "$top/stubs/SiloFunctions/bin/Debug/net48/SiloFunctions.exe" > "$work/service.log" 2>&1 &
  echo $! > "$work/pids"
  mkdir -p "$work/mail/tmp" "$work/mail/new" "$work/mail/cur"
  /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$work/mail" > "$work/smtp.log" 2>&1 &
  echo $! >> "$work/pids"
  wait_port 8081
  wait_port 2525
}

run() {
  start
  (cd "$work" && LD_PRELOAD="$top/stubs/win32/libuser32.so" mono "$top/src/bin/Debug/net48/ReportScheduling.exe") || true
  stop
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  run) run ;;
  *) echo "usage: stubs.sh [start|stop|run]" >&2; exit 2 ;;
esac
