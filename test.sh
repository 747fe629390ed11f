#!/usr/bin/env bash
# Builds everything and runs the tests: starts the stand-in command server (and MariaDB) first,
# so the tests that go through the clients reach it.
set -euo pipefail
cd "$(dirname "$0")"
eval "$(bash stubs/XNetServer/start.sh)"
dotnet build VelriMex.slnx -nologo -v q
dotnet test VelriMex.slnx --no-build -nologo -v q
