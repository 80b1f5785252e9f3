#!/usr/bin/env bash
# Compila todo (programa, stand-ins y pruebas) y ejecuta las pruebas con los servidores locales.
set -euo pipefail
cd "$(dirname "$0")/.."
need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb xauth)
fc-list 2>/dev/null | grep -qi dejavu || need+=(fonts-dejavu-core fontconfig)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
bash scripts/servicios.sh
dotnet build tests/JalnoVio.Tests/JalnoVio.Tests.vbproj -c Release -nologo -v q
# Robot LorneRel sustituto (stubs/LorneRelRobot): el programa lo encuentra por LORNEREL_ROBOT_PATH.
dotnet build stubs/LorneRelRobot/LorneRelRobot.vbproj -c Release -nologo -v q
export LORNEREL_ROBOT_PATH="$PWD/stubs/LorneRelRobot/bin/Release/net48/LorneRelRobot.exe"
export LORNEREL_SKIP_UPDATE=1
out=tests/JalnoVio.Tests/bin/Release/net48
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
rc=0
rm -f /tmp/jalnovio-tests.xml
timeout 3000 xvfb-run -a -s "-screen 0 1400x1000x24" mono "$runner" "$out/JalnoVio.Tests.dll" -noshadow -xml /tmp/jalnovio-tests.xml || rc=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse('/tmp/jalnovio-tests.xml').getroot().find('assembly')
print(f"{a.get('passed')} passed, {a.get('failed')} failed, {a.get('skipped')} skipped")
PY
exit $rc
