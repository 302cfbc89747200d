#!/usr/bin/env bash
# Stand-in for the printer (a device): starts CUPS and makes a cups-pdf queue named PDF the default
# printer. Every printed job lands as a PDF file in ~/PDF.
set -e
pgrep -x cupsd >/dev/null || /usr/sbin/cupsd
for i in $(seq 30); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 1; done
lpadmin -p PDF -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd -E
lpadmin -d PDF
mkdir -p ~/PDF
