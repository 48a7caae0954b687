#!/usr/bin/env bash
# Stand-in for the printer: starts CUPS with the cups-pdf virtual printer "PDF" as the default
# printer. Each job printed on it lands as a PDF file in $HOME/PDF a moment later. Run as root.
set -eu
running() { lpstat -r 2>/dev/null | grep -q "is running"; }
running || cupsd
for i in $(seq 50); do running && break; sleep 0.2; done
lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_noopt.ppd
lpadmin -d PDF
