#!/bin/bash
# Stand-in for the printers the app prints to: Debian's CUPS with one queue, "PDF"
# (printer-driver-cups-pdf), which turns every job into a PDF file instead of paper. It also
# needs libgdiplus, over which System.Drawing draws the pages. Installs what is missing, starts
# cupsd without systemd and adds the queue; running it again changes nothing.
# Usage (as root): bash stubs/cups/setup.sh
set -euo pipefail

need=()
command -v cupsd >/dev/null 2>&1 || need+=(cups)
command -v lpadmin >/dev/null 2>&1 || need+=(cups-client)
[ -x /usr/lib/cups/backend/cups-pdf ] || need+=(printer-driver-cups-pdf)
ldconfig -p 2>/dev/null | grep -q libgdiplus || need+=(libgdiplus)
command -v gs >/dev/null 2>&1 || need+=(ghostscript)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

# cupsd forks into the background by itself; start it only when it does not answer.
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  mkdir -p /run/cups
  cupsd
  for _ in $(seq 1 50); do
    lpstat -r 2>/dev/null | grep -q "is running" && break
    sleep 0.2
  done
fi
lpstat -r | grep -q "is running" || { echo "cupsd did not start" >&2; exit 1; }

if ! lpstat -p PDF >/dev/null 2>&1; then
  lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd -o printer-is-shared=false
fi
cupsenable PDF
cupsaccept PDF
lpadmin -d PDF
lpstat -p PDF -d
