#!/usr/bin/env bash
# Starts the stand-in outside services (see Program.cs): the assistant backend, the update
# manifest server and the book-transfer endpoint, one small web program on 127.0.0.1; builds it,
# runs it in the background and waits for GET /health. Already running: nothing to do. It also puts
# the updater stand-in (VelriMexUpdater.exe here) beside the app's build output, where the title
# bar looks for it.
#
#   eval "$(bash stubs/OutsideServices/start.sh)"   # exports ROOTY_ENDPOINT, VELRIMEX_UPDATE_MANIFEST,
#       BOOK_TRANSFER_ENDPOINT (the addresses the code reads) and BOOK_TRANSFER_LOG, VELRIMEX_UPDATER_LOG,
#       VELRIMEX_UPDATE_DIR (what the stand-ins record, the folder of served manifests)
#   bash stubs/OutsideServices/start.sh stop        # stops the program it started
#
# Settings: OUTSIDE_STUB_PORT (5090), OUTSIDE_STUB_RUN (folder for log, pid and records,
# /tmp/outside-stub), OUTSIDE_STUB_APP_OUT (where the app's build output is,
# 002_BrileTra/src/bin/Debug/net10.0). Progress goes to stderr; stdout carries only the export lines.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${OUTSIDE_STUB_PORT:-5090}"
run="${OUTSIDE_STUB_RUN:-/tmp/outside-stub}"
appout="${OUTSIDE_STUB_APP_OUT:-$here/../../002_BrileTra/src/bin/Debug/net10.0}"
log="$run/server.log"
pidfile="$run/server.pid"
base="http://127.0.0.1:$port"
mkdir -p "$run"
say() { echo "start.sh: $*" >&2; }
exports() {
  echo "export ROOTY_ENDPOINT=$base/velrimex-rooty.php"
  echo "export VELRIMEX_UPDATE_MANIFEST=$base/software/velrimex/downloads/latest.json"
  echo "export BOOK_TRANSFER_ENDPOINT=$base/almanac/register_book_transfer.php"
  echo "export BOOK_TRANSFER_LOG=$run/book-transfers.jsonl"
  echo "export VELRIMEX_UPDATER_LOG=$run/updater.log"
  echo "export VELRIMEX_UPDATE_DIR=$run/updates"
}
healthy() {
  if command -v curl >/dev/null 2>&1; then curl -fsS -m 2 "$base/health" >/dev/null 2>&1; return; fi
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

# The manifests it serves: the shipped one, in a folder a run may add others to.
mkdir -p "$run/updates"
cp "$here/updates/latest.json" "$run/updates/latest.json"

# The updater stand-in beside the app (the app's build keeps files it did not make).
mkdir -p "$appout"
cp "$here/VelriMexUpdater.exe" "$appout/VelriMexUpdater.exe"
chmod +x "$appout/VelriMexUpdater.exe"

if healthy; then say "already running on $base"; exports; exit 0; fi

if [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; then
  say "process $(cat "$pidfile") is starting"
else
  say "building the outside-services stand-in"
  for attempt in 1 2 3; do
    if dotnet build "$here/OutsideServices.csproj" -c Release -nologo -v q >"$run/build.log" 2>&1; then break; fi
    [ "$attempt" = 3 ] && { cat "$run/build.log" >&2; say "build failed"; exit 1; }
    sleep 5   # another build may hold a file in obj/
  done
  dll="$here/bin/Release/net10.0/OutsideServices.dll"
  (cd "$here" && OUTSIDE_STUB_PORT="$port" OUTSIDE_STUB_RUN="$run" exec nohup dotnet "$dll" >>"$log" 2>&1) &
  echo $! >"$pidfile"
fi
for _ in $(seq 1 120); do
  if healthy; then say "listening on $base (log $log)"; exports; exit 0; fi
  if ! kill -0 "$(cat "$pidfile")" 2>/dev/null; then tail -20 "$log" >&2; say "server exited"; exit 1; fi
  sleep 0.5
done
say "no answer on /health"; tail -20 "$log" >&2; exit 1
