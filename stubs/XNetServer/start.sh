#!/usr/bin/env bash
# Starts the stand-in XNet command server (see Program.cs) on 127.0.0.1 over a local MariaDB:
# installs and starts MariaDB when needed, makes the server's database user, builds the server and
# runs it in the background, waits for GET /health. Already running: nothing to do.
#
#   eval "$(bash stubs/XNetServer/start.sh)"     # exports XNET_API_ENDPOINT and XNET_STUB_LOG
#   bash stubs/XNetServer/start.sh stop          # stops the server it started
#
# Settings: XNET_STUB_PORT (5080), XNET_STUB_DB (connection string, default the xnet_stub user made
# here), XNET_STUB_DB_NAME (xnet_stub), XNET_STUB_RUN (folder for log and pid, /tmp/xnet-stub).
# Progress goes to stderr; stdout carries only the export lines.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${XNET_STUB_PORT:-5080}"
run="${XNET_STUB_RUN:-/tmp/xnet-stub}"
log="$run/server.log"
pidfile="$run/server.pid"
endpoint="http://127.0.0.1:$port/api/commands"
mkdir -p "$run"
say() { echo "start.sh: $*" >&2; }
exports() { echo "export XNET_API_ENDPOINT=$endpoint"; echo "export XNET_STUB_LOG=$log"; }
healthy() {
  if command -v curl >/dev/null 2>&1; then curl -fsS -m 2 "http://127.0.0.1:$port/health" >/dev/null 2>&1; return; fi
  # Without curl: a plain HTTP/1.0 request over bash's /dev/tcp.
  (exec 3<>"/dev/tcp/127.0.0.1/$port" && printf 'GET /health HTTP/1.0\r\nHost: 127.0.0.1\r\n\r\n' >&3 && timeout 2 head -1 <&3 | grep -q ' 200') 2>/dev/null
}

if [ "${1:-}" = "stop" ]; then
  if [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; then
    kill "$(cat "$pidfile")"
    for _ in $(seq 1 40); do kill -0 "$(cat "$pidfile")" 2>/dev/null || break; sleep 0.25; done
    say "stopped"
  fi
  rm -f "$pidfile"; exit 0
fi

if healthy; then say "already running on $endpoint"; exports; exit 0; fi

# MariaDB: installed and answering.
if ! command -v mariadbd >/dev/null 2>&1 && ! command -v mysqld >/dev/null 2>&1; then
  say "installing mariadb-server"
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq >&2 || true
  apt-get install -y -qq mariadb-server >&2
fi
if ! mariadb-admin ping --silent >/dev/null 2>&1; then
  say "starting MariaDB"
  service mariadb start >&2 2>&1 || service mysql start >&2 2>&1 || true
  if ! mariadb-admin ping --silent >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld 2>/dev/null || true
    (nohup mysqld_safe --user=mysql >/dev/null 2>&1 &)
  fi
  for _ in $(seq 1 60); do mariadb-admin ping --silent >/dev/null 2>&1 && break; sleep 0.5; done
  mariadb-admin ping --silent >/dev/null 2>&1 || { say "MariaDB did not start"; exit 1; }
fi
if [ -z "${XNET_STUB_DB:-}" ]; then
  mariadb -e "CREATE USER IF NOT EXISTS 'xnet_stub'@'localhost' IDENTIFIED BY 'xnet_stub';
    CREATE USER IF NOT EXISTS 'xnet_stub'@'127.0.0.1' IDENTIFIED BY 'xnet_stub';
    GRANT ALL PRIVILEGES ON *.* TO 'xnet_stub'@'localhost' WITH GRANT OPTION;
    GRANT ALL PRIVILEGES ON *.* TO 'xnet_stub'@'127.0.0.1' WITH GRANT OPTION;"
fi

# The server: build, start in the background, wait for /health.
if [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; then
  say "server process $(cat "$pidfile") is starting"
else
  say "building the server"
  for attempt in 1 2 3; do
    if dotnet build "$here/XNetServer.csproj" -c Release -nologo -v q >"$run/build.log" 2>&1; then break; fi
    [ "$attempt" = 3 ] && { cat "$run/build.log" >&2; say "build failed"; exit 1; }
    sleep 5   # another build may hold a file in obj/
  done
  dll="$here/bin/Release/net10.0/XNetServer.dll"
  (cd "$here" && XNET_STUB_PORT="$port" exec nohup dotnet "$dll" >>"$log" 2>&1) &
  echo $! >"$pidfile"
fi
for _ in $(seq 1 120); do
  if healthy; then say "listening on $endpoint (log $log)"; exports; exit 0; fi
  if ! kill -0 "$(cat "$pidfile")" 2>/dev/null; then tail -20 "$log" >&2; say "server exited"; exit 1; fi
  sleep 0.5
done
say "no answer on /health"; tail -20 "$log" >&2; exit 1
