#!/usr/bin/env bash
# Builds everything and runs the tests: starts the stand-ins first (the command server with
# MariaDB, the outside services, the CUPS PDF printer), so the tests that go through the clients
# reach them.
set -euo pipefail
cd "$(dirname "$0")"
eval "$(bash stubs/XNetServer/start.sh)"
eval "$(bash stubs/OutsideServices/start.sh)"
bash stubs/cups/setup.sh >/dev/null
export VELRIMEX_PDF_PRINTER=PDF
dotnet build VelriMex.slnx -nologo -v q
dotnet test VelriMex.slnx --no-build -nologo -v q
