#!/bin/sh
# SUSTITUTO (stand-in) de la impresora de tickets y su cajón: no es la impresora real.
# Arranca el CUPS de Debian y deja como impresora predeterminada la cola "Ticket" de cups-pdf:
# cada PrintDocument.Print() del programa acaba como un PDF en $HOME/PDF.
# Necesita los paquetes cups y printer-driver-cups-pdf, y ejecutarse como root. Arráncalo antes que
# el programa: Mono lee la lista de impresoras una sola vez.
set -e
if ! lpstat -r | grep -q "is running"; then
    /usr/sbin/cupsd
    for i in $(seq 1 50); do lpstat -r | grep -q "is running" && break; sleep 0.2; done
fi
lpadmin -p Ticket -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d Ticket
