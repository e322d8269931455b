#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono; ends with "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build eFacturacion.slnx 2>&1 | grep -E "error|Build succeeded" | sort -u
export MONO_IOMAP=all
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
rc=0
mono "$runner" tests/bin/Debug/Pruebas.dll -xml tests/bin/resultados.xml || rc=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse('tests/bin/resultados.xml').getroot().find('assembly')
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors'))} failed")
PY
exit $rc
