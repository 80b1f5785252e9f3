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
# Cada pasada tiene su tope y su propio fichero de resultados; la que muere o se cuelga sin escribirlo se
# repite (dos veces como mucho) y manda el fichero: una prueba que falla hace fallar la orden. Un fallo nativo
# de Mono o libgdiplus («double free or corruption») no es un fallo de las pruebas (README, «Lo que aquí no se
# alcanza»). no-gdb-backtrace: esta versión de Mono no lanza su volcado («Telemetry Dumper»), que se colgaba;
# MONO_NO_UNLOAD: Mono no descarga el dominio de las pruebas al terminar, donde también fallaba.
export MONO_DEBUG=no-gdb-backtrace MONO_NO_UNLOAD=1
xml=$(mktemp /tmp/jalnovio-tests.XXXXXX)
salida=$(mktemp /tmp/jalnovio-tests-salida.XXXXXX)
trap 'rm -f "$xml" "$salida"' EXIT
for pasada in 1 2 3; do
  rm -f "$xml"
  rc=0
  timeout -k 30 900 xvfb-run -a -s "-screen 0 1400x1000x24" mono "$runner" "$out/JalnoVio.Tests.dll" -noshadow -xml "$xml" > "$salida" 2>&1 &
  pid=$!
  tail -n +1 -f --pid=$pid "$salida" &
  # Aun así Mono puede quedarse colgado en su informe de un fallo nativo: se corta 20 s después.
  while kill -0 $pid 2>/dev/null; do
    if grep -q "Native Crash Reporting" "$salida"; then sleep 20; kill -KILL -- -$pid 2>/dev/null || true; fi
    sleep 5
  done
  wait $pid || rc=$?
  wait
  [ -s "$xml" ] && break
  echo "test.sh: el ejecutor de pruebas acabó sin resultados (código $rc) en la pasada $pasada de 3" >&2
  if [ "$pasada" -lt 3 ]; then echo "test.sh: se repiten las pruebas" >&2; else exit 1; fi
done
python3 - "$xml" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find('assembly')
print(f"{a.get('passed')} passed, {a.get('failed')} failed, {a.get('skipped')} skipped")
sys.exit(1 if int(a.get('failed')) or int(a.get('errors', 0)) else 0)
PY
