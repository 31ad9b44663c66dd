#!/usr/bin/env bash
# Avvia il programma con i suoi stand-in: le schede sulla linea ccTalk (SchedeCcTalk, su una pty
# che socat collega come COM1 nella cartella dell'eseguibile), la libreria ptyioctl per aprire la
# pty con la SerialPort di Mono, e il file server aziendale con il server FTP (condivisione.sh).
# Uso: stubs/avvia.sh [file delle schede]     SENZA_CONDIVISIONE=1 avvia senza file server e FTP
set -e
QUI=$(cd "$(dirname "$0")" && pwd)
RADICE=$(dirname "$QUI")
SCHEDE=$(realpath "${1:-$QUI/schede.txt}")
dotnet build "$RADICE/src" -nologo -v q
dotnet build "$QUI/SchedeCcTalk" -nologo -v q
ESE=$RADICE/src/bin/Debug/net48
gcc -shared -fPIC -o "$ESE/ptyioctl.so" "$QUI/ptyioctl.c" -ldl
[ -n "$SENZA_CONDIVISIONE" ] || bash "$QUI/condivisione.sh"
mkdir -p "$HOME/Desktop"
cd "$ESE"
socat pty,raw,echo=0,link=COM1 SYSTEM:"exec mono '$QUI/SchedeCcTalk/bin/Debug/net48/SchedeCcTalk.exe' '$SCHEDE'" 2> schede.log &
SOCAT=$!
trap 'kill $SOCAT 2>/dev/null; [ -f "$QUI/ftp.pid" ] && kill $(cat "$QUI/ftp.pid") 2>/dev/null; rm -f "$QUI/ftp.pid"' EXIT
while [ ! -e COM1 ]; do sleep 0.2; done
export MONO_IOMAP=all LD_PRELOAD=$ESE/ptyioctl.so
if [ -n "$DISPLAY" ]; then mono AggiornamentoSchede.exe; else xvfb-run -a mono AggiornamentoSchede.exe; fi
