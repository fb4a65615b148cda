#!/usr/bin/env bash
# Compila le tre parti, i sostituti di stubs/ e le prove, poi esegue tutte le prove
# sotto Mono e Xvfb, con il sostituto del servizio licenze in ascolto su 127.0.0.1.
# Chiude con la riga "N passed, N failed".
set -u
cd "$(dirname "$0")"
dotnet build FileIndexer.sln -nologo -v q || exit 1

nunit="${NUGET_PACKAGES:-$HOME/.nuget/packages}/nunit.consolerunner/3.16.3/tools/nunit3-console.exe"
lavoro=$(mktemp -d)
porta=18479
export MONO_IOMAP=all
export PATH="$PWD/stubs:$PATH"
export SOLLAZO_LICENZE_URL="http://127.0.0.1:$porta"
export FILEINDEXER_EXPLORER_REGISTRO="$lavoro/explorer.log"
export TMPDIR="$lavoro"

# ogni esecuzione parte da un database e da un registro nuovi
rm -f bin/tests/FileIndex.db* bin/tests/FileIndexer.log* bin/tests/licenza*
mono bin/stubs/ServizioLicenze.exe "$SOLLAZO_LICENZE_URL/" > "$lavoro/licenze.log" 2>&1 &
servizio=$!
trap 'kill $servizio 2>/dev/null; rm -rf "$lavoro"' EXIT
for _ in $(seq 50); do
  grep -q "in ascolto" "$lavoro/licenze.log" 2>/dev/null && break
  sleep 0.2
done

xvfb-run -a -s "-screen 0 1600x1000x24" mono "$nunit" bin/tests/FileIndexer.Tests.dll \
  --noheader --workers=0 --result="$lavoro/risultati.xml" --work="$lavoro"
esito=$?

python3 - "$lavoro/risultati.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    r = ET.parse(sys.argv[1]).getroot()
    print(f"{r.get('passed')} passed, {r.get('failed')} failed")
except Exception as e:
    print(f"0 passed, 1 failed  (no test results: {e})")
PY
exit $esito
