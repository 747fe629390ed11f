#!/usr/bin/env bash
# Starts the program: the stand-ins it calls from stubs/, then the app (under Xvfb where there is
# no display).
set -euo pipefail
cd "$(dirname "$0")"
bash ./install-deps.sh
eval "$(bash stubs/XNetServer/start.sh)"
echo "command server: $XNET_API_ENDPOINT"
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x900x24 >/dev/null 2>&1 &
  export DISPLAY=:99
  sleep 1
fi
exec dotnet run --project 002_BrileTra/src/BrileTra.csproj
