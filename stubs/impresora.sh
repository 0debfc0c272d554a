#!/bin/sh
# STAND-IN for the receipt printer and its cash drawer: not the real printer.
# Starts Debian's CUPS and makes the cups-pdf queue "Ticket" the default printer: every
# PrintDocument.Print() of the program lands as a PDF in $HOME/PDF.
# Needs the packages cups and printer-driver-cups-pdf, run as root. Start it before the program:
# Mono lists the printers only once.
set -e
if ! lpstat -r | grep -q "is running"; then
    /usr/sbin/cupsd
    for i in $(seq 1 50); do lpstat -r | grep -q "is running" && break; sleep 0.2; done
fi
lpadmin -p Ticket -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d Ticket
