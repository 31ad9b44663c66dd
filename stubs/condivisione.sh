#!/usr/bin/env bash
# STAND-IN del file server aziendale (\\server) e del server FTP degli IMEI: non sono i server veri.
# Con MONO_IOMAP=all i percorsi \\server\... del programma diventano /server/...: qui si crea il
# file che segna la rete aziendale e le impostazioni di upload, che puntano al server FTP di
# Debian (python3-pyftpdlib) avviato su 127.0.0.1. I file caricati arrivano in stubs/ftp-ricevuti.
# Uso: condivisione.sh [cartella FTP]   (FTP_PORTA, FTP_UTENTE, FTP_PASSWORD cambiano i default)
set -e
QUI=$(cd "$(dirname "$0")" && pwd)
CARTELLA_FTP=${1:-$QUI/ftp-ricevuti}
FTP_PORTA=${FTP_PORTA:-2121}
FTP_UTENTE=${FTP_UTENTE:-collaudo}
FTP_PASSWORD=${FTP_PASSWORD:-imei2121}
[ -f "$QUI/ftp.pid" ] && kill "$(cat "$QUI/ftp.pid")" 2>/dev/null && sleep 0.5
mkdir -p /server/collaudosoftware/DATI_RW/collaudosap "/server/Produzione Change/4 AAA Hardware 0.0 Freescale" "$CARTELLA_FTP"
touch /server/collaudosoftware/DATI_RW/collaudosap/sono_in_bratevia.txt
printf 'UsernameFTP=%s\r\nPasswordFTP=%s\r\nServer=ftp://127.0.0.1:%s\r\n' "$FTP_UTENTE" "$FTP_PASSWORD" "$FTP_PORTA" \
  > "/server/Produzione Change/4 AAA Hardware 0.0 Freescale/Impostazioni upload Imei.txt"
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p "$FTP_PORTA" -w -d "$CARTELLA_FTP" -u "$FTP_UTENTE" -P "$FTP_PASSWORD" \
  > "$CARTELLA_FTP/../ftp.log" 2>&1 &
echo $! > "$QUI/ftp.pid"
