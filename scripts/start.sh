#!/usr/bin/env bash
# Arranca JalnoVio como lo hace un usuario: servidores locales, esquema cargado y ventana de login.
set -euo pipefail
cd "$(dirname "$0")/.."
command -v mono >/dev/null || { apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth >/dev/null; }
bash scripts/servicios.sh
dotnet build src/JalnoVio.vbproj -c Release -nologo -v q
# Robot LorneRel sustituto (stubs/LorneRelRobot): el programa lo encuentra por LORNEREL_ROBOT_PATH.
dotnet build stubs/LorneRelRobot/LorneRelRobot.vbproj -c Release -nologo -v q
export LORNEREL_ROBOT_PATH="$PWD/stubs/LorneRelRobot/bin/Release/net48/LorneRelRobot.exe"
export LORNEREL_SKIP_UPDATE=1
exe=src/bin/Release/net48/JalnoVio.exe
# El programa trabaja con la cultura española (coma decimal), como en los puestos de obra.
export LANG=es_ES.UTF-8
if [ -n "${DISPLAY:-}" ]; then exec mono "$exe" "$@"; else exec xvfb-run -a mono "$exe" "$@"; fi
