#!/usr/bin/env bash
# Starts the program: the stand-ins it calls from stubs/, then the app (under Xvfb where there is
# no display).
set -euo pipefail
cd "$(dirname "$0")"
bash ./install-deps.sh
eval "$(bash stubs/XNetServer/start.sh)"
echo "command server: $XNET_API_ENDPOINT"
