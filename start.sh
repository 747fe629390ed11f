#!/usr/bin/env bash
# Starts the program: the stand-ins it calls from stubs/, then the app (under Xvfb where there is
# no display).
set -euo pipefail
cd "$(dirname "$0")"
bash ./install-deps.sh --app
eval "$(bash stubs/XNetServer/start.sh)"
eval "$(bash stubs/OutsideServices/start.sh)"
bash stubs/cups/setup.sh >/dev/null
export VELRIMEX_PDF_PRINTER=PDF
echo "command server: $XNET_API_ENDPOINT"
echo "outside services: $ROOTY_ENDPOINT $VELRIMEX_UPDATE_MANIFEST $BOOK_TRANSFER_ENDPOINT"
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x900x24 >/dev/null 2>&1 &
  export DISPLAY=:99
  sleep 1
fi
# Uno asks the desktop portal for its open/save dialogs.
export XDG_CURRENT_DESKTOP="${XDG_CURRENT_DESKTOP:-GNOME}"
exec dbus-run-session -- dotnet run --project 002_BrileTra/src/BrileTra.csproj
