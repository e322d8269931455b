#!/usr/bin/env bash
# Builds the solution, starts the service and what it needs (start.sh), runs the tests under Mono,
# stops everything; ends with "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build eFacturacion.slnx 2>&1 | grep -E "error|Build succeeded" | sort -u
bash start.sh
trap 'bash start.sh stop' EXIT
export MONO_IOMAP=all
# The runner sits beside the tests and runs them in its own app domain (Mono can hang unloading a
# second one), so the code's AppDomain.CurrentDomain.BaseDirectory is the tests' folder.
cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/* tests/bin/Debug/
rc=0
mono tests/bin/Debug/xunit.console.exe tests/bin/Debug/Pruebas.dll -noappdomain -xml tests/bin/resultados.xml || rc=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse('tests/bin/resultados.xml').getroot().find('assembly')
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors'))} failed")
PY
exit $rc
