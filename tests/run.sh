#!/usr/bin/env bash
# Builds the solution, starts the service and what it needs (start.sh), runs the tests under Mono,
# stops everything; ends with "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build eFacturacion.slnx 2>&1 | grep -E "error|Build succeeded" | sort -u
bash start.sh
trap 'bash start.sh stop' EXIT
export MONO_IOMAP=all
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
rc=0
timeout 1200 mono "$runner" tests/bin/Debug/Pruebas.dll -xml tests/bin/resultados.xml || rc=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse('tests/bin/resultados.xml').getroot().find('assembly')
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors'))} failed")
PY
exit $rc
