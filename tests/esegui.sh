#!/usr/bin/env bash
# Compila ed esegue i test sotto Mono, con uno schermo X (Xvfb), la libreria ptyioctl per la
# porta seriale e MONO_IOMAP=all per i percorsi con la barra rovesciata.
set -euo pipefail
cd "$(dirname "$0")/.."
gcc -shared -fPIC -o stubs/ptyioctl.so stubs/ptyioctl.c -ldl
export MONO_IOMAP=all LD_PRELOAD=$PWD/stubs/ptyioctl.so
xvfb-run -a -s "-screen 0 1280x800x24" dotnet test tests/AggiornamentoSchede.Tests
