#!/usr/bin/env bash
# Compila y ejecuta todas las pruebas bajo Mono; termina con la línea "N passed, N failed".
# Necesita PostgreSQL en localhost:5432 (las pruebas crean su base de datos con db/crear.sh).
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/Tests.vbproj -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
export MONO_IOMAP=all
export MONO_EVENTLOG_TYPE="local:${TMPDIR:-/tmp}/ahora-eventlog-pruebas"
salida=$(mktemp)
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll -noshadow "$@" 2>&1 | tee "$salida"
resumen=$(grep -E "Total: [0-9]+" "$salida" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$resumen")
fallos=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$resumen")
errores=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$resumen")
omitidas=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$resumen")
rm -f "$salida"
if [ -z "$resumen" ]; then echo "0 passed, 1 failed"; exit 1; fi
fallos=$((fallos + errores))
echo "$((total - fallos - omitidas)) passed, $fallos failed"
[ "$fallos" -eq 0 ] && [ "$total" -gt 0 ]
