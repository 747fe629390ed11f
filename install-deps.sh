#!/usr/bin/env bash
# Installs the Debian packages the build, tests and program need: libgdiplus (System.Drawing on
# Linux), MariaDB (the stand-in command server's data), Xvfb and fonts (the app's window).
set -euo pipefail
need=()
for p in libgdiplus mariadb-server mariadb-client xvfb fonts-dejavu-core; do
  dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
if [ ${#need[@]} -gt 0 ]; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq
  apt-get install -y -qq --no-install-recommends "${need[@]}" >/dev/null
fi
