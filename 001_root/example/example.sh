#!/usr/bin/env bash
# Runs the root library's example (Program.vb beside this script) against the stand-ins: starts the
# stand-in command server and MariaDB (stubs/XNetServer/start.sh), makes the local get_data
# stand-in (stubs/LocalDatabase/setup.sh), builds the FiscalHost stand-in, whose folder the example
# passes to the PF550 driver as its installation folder (the driver starts it from there), then
# runs the example. The invoice page goes to $EXAMPLE_OUTPUT (default /tmp/root-example).
#
#   bash 001_root/example/example.sh
set -euo pipefail
top="$(cd "$(dirname "$0")/../.." && pwd)"
cd "$top"
eval "$(bash stubs/XNetServer/start.sh)"
eval "$(bash stubs/LocalDatabase/setup.sh)"
for attempt in 1 2 3; do
  dotnet build stubs/FiscalHost/FiscalHost.csproj -nologo -v q >/dev/null &&
    dotnet build 001_root/example/RootExample.vbproj -nologo -v q >/dev/null && break
  [ "$attempt" = 3 ] && { echo "example.sh: build failed" >&2; exit 1; }
  sleep 5   # another build may hold a file in obj/
done
export FISCALHOST_ROOT="$top/stubs/FiscalHost/bin/Debug/net10.0"
export EXAMPLE_OUTPUT="${EXAMPLE_OUTPUT:-/tmp/root-example}"
mkdir -p "$EXAMPLE_OUTPUT"
dotnet run --no-build --project 001_root/example/RootExample.vbproj
