#!/usr/bin/env bash
# Avvia un programma con i sostituti di stubs/: il servizio licenze che rifiuta sempre
# (su 127.0.0.1), explorer.exe e la libreria kernel32.
#   bash avvia.sh            la finestra (su $DISPLAY, altrimenti sotto Xvfb)
#   bash avvia.sh servizio   FileIndexerService.exe /console (INVIO per terminare)
set -u
cd "$(dirname "$0")"
[ -f bin/FileIndexer.exe ] && [ -f bin/stubs/ServizioLicenze.exe ] || dotnet build FileIndexer.sln -nologo -v q || exit 1

porta=${PORTA_LICENZE:-8479}
export MONO_IOMAP=all
export PATH="$PWD/stubs:$PATH"
export SOLLAZO_LICENZE_URL="http://127.0.0.1:$porta"
mono bin/stubs/ServizioLicenze.exe "$SOLLAZO_LICENZE_URL/" &
licenze=$!
trap 'kill $licenze 2>/dev/null' EXIT
sleep 1

if [ "${1:-finestra}" = servizio ]; then
  mono bin/FileIndexerService.exe /console
elif [ -n "${DISPLAY:-}" ]; then
  mono bin/FileIndexer.exe "${@:2}"
else
  xvfb-run -a -s "-screen 0 1600x1000x24" mono bin/FileIndexer.exe "${@:2}"
fi
