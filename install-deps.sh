#!/usr/bin/env bash
# Installs the Debian packages the build, tests and program need: libgdiplus (System.Drawing on
# Linux), MariaDB (the stand-in command server's data), Xvfb and fonts (the app's window).
# With --app also what the running app's open/save dialogs need on Uno's X11 host (a desktop
# portal on a D-Bus session), and what opens a file in its application (xdg-open, the desktop
# files' MIME cache, a text editor for the housing-law tasks' JSON file).
set -euo pipefail
want=(libgdiplus mariadb-server mariadb-client xvfb fonts-dejavu-core)
[ "${1:-}" = "--app" ] && want+=(dbus xdg-desktop-portal xdg-desktop-portal-gtk xdg-utils desktop-file-utils mousepad)
need=()
for p in "${want[@]}"; do
  dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
if [ ${#need[@]} -gt 0 ]; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq
  apt-get install -y -qq --no-install-recommends "${need[@]}" >/dev/null
fi
