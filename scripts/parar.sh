#!/usr/bin/env bash
# Para el slapd y el sshd que arranca scripts/servicios.sh (por su fichero pid).
# MariaDB sigue en marcha salvo con --bd. Los datos (directorio, claves, documentos) se conservan.
set -uo pipefail
ESTADO=${JALNOVIO_ESTADO:-/var/lib/jalnovio}
for pid in "$ESTADO/ldap/slapd.pid" "$ESTADO/ssh/sshd.pid"; do
  [ -s "$pid" ] && kill "$(cat "$pid")" 2>/dev/null && echo "parar.sh: parado $(basename "$pid" .pid)"
  rm -f "$pid"
done
if [ "${1:-}" = "--bd" ]; then
  if [ -d /run/systemd/system ]; then systemctl stop mariadb; else mysqladmin -uroot shutdown; fi
  echo "parar.sh: parado MariaDB"
fi
exit 0
