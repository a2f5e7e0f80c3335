#!/usr/bin/env bash
# Compila todo, levanta la base de datos de prueba y corre cada proyecto de pruebas con Mono.
# Termina con la línea "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
export LANG=es_PY.UTF-8 LC_ALL=es_PY.UTF-8 MONO_IOMAP=all

dotnet build IntegracionContable.sln -nologo -v q || exit 1
if [ -f stubs/SqlServer/start.sh ]; then bash stubs/SqlServer/start.sh || exit 1; fi

runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
passed=0; failed=0
for dll in Tests/*/bin/Debug/*.Tests.dll; do
  out=$(xvfb-run -a mono "$runner" "$dll" 2>&1); echo "$out"
  line=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' <<<"$out" | tail -1)
  read -r total errors fails skipped < <(grep -o '[0-9]\+' <<<"$line" | xargs)
  if [ -z "$line" ]; then failed=$((failed + 1)); continue; fi
  passed=$((passed + total - errors - fails - skipped)); failed=$((failed + errors + fails))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
