#!/usr/bin/env bash
# Arranca los servidores locales de JalnoVio (paquetes de Debian), todos solo en 127.0.0.1:
#   MariaDB  127.0.0.1:3306  base intranet cargada con src/db/load.sh (se recarga si cambia src/db)
#   slapd    ldap://127.0.0.1:389  base dc=jalnovio,dc=local, usuario demo@jalnovio.local / demo1234
#            (bind DN uid=demo,ou=people,dc=jalnovio,dc=local; admin cn=admin,dc=jalnovio,dc=local / jalnovio)
#   sshd     127.0.0.1:2222  solo SFTP, usuario jalnovio / jalnovio, enjaulado; documentos en /documentos
# Se ejecuta como root; es idempotente (lo que ya está en marcha se deja como está).
# Variables opcionales: JALNOVIO_ESTADO (/var/lib/jalnovio), JALNOVIO_SFTP_RAIZ (/srv/jalnovio-sftp).
# Parada: scripts/parar.sh
set -euo pipefail
cd "$(dirname "$0")/.."
PLANTILLAS=scripts/servicios
ESTADO=${JALNOVIO_ESTADO:-/var/lib/jalnovio}
RAIZ=${JALNOVIO_SFTP_RAIZ:-/srv/jalnovio-sftp}

vivo() { [ -s "$1" ] && kill -0 "$(cat "$1")" 2>/dev/null; }
esperar() { for _ in $(seq 60); do "$@" >/dev/null 2>&1 && return 0; sleep 1; done; echo "servicios.sh: no responde: $*" >&2; return 1; }

# 1. Paquetes que falten (espera al bloqueo de dpkg si otro apt está instalando).
falta=()
for p in mariadb-server slapd ldap-utils openssh-server; do
  dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q "ok installed" || falta+=("$p")
done
if [ ${#falta[@]} -gt 0 ]; then
  # Los servicios de los paquetes no deben arrancar (escucharían fuera de 127.0.0.1 o en 389/22).
  politica=0
  if [ ! -e /usr/sbin/policy-rc.d ]; then
    printf '#!/bin/sh\nexit 101\n' > /usr/sbin/policy-rc.d; chmod 755 /usr/sbin/policy-rc.d; politica=1
  fi
  export DEBIAN_FRONTEND=noninteractive
  apt-get -o DPkg::Lock::Timeout=900 update -qq
  apt-get -o DPkg::Lock::Timeout=900 install -y -qq "${falta[@]}" >/dev/null
  [ $politica = 1 ] && rm -f /usr/sbin/policy-rc.d
  if [ -d /run/systemd/system ]; then
    [[ " ${falta[*]} " == *" slapd "* ]] && systemctl disable --now slapd >/dev/null 2>&1 || true
    [[ " ${falta[*]} " == *" openssh-server "* ]] && systemctl disable --now ssh >/dev/null 2>&1 || true
  fi
fi
install -d -m 755 "$ESTADO"

# 2. MariaDB en 127.0.0.1:3306 (root entra por el socket unix); la base se carga en el paso 5.
if ! mysqladmin ping >/dev/null 2>&1; then
  if [ -d /run/systemd/system ]; then
    systemctl start mariadb
  else
    install -d -o mysql -g mysql /run/mysqld
    (setsid mysqld_safe --bind-address=127.0.0.1 --port=3306 >/dev/null 2>&1 &)
  fi
  esperar mysqladmin ping
fi

# 3. OpenLDAP propio (slapd.conf + base mdb en $ESTADO/ldap), sin la configuración del paquete.
L="$ESTADO/ldap"
if ! vivo "$L/slapd.pid"; then
  install -d -m 700 "$L" "$L/datos"
  sed -e "s|@ESTADO@|$ESTADO|g" -e "s|@ROOTPW@|$(slappasswd -s jalnovio)|" "$PLANTILLAS/slapd.conf" > "$L/slapd.conf"
  if [ ! -s "$L/datos/data.mdb" ]; then
    sed "s|@DEMOPW@|$(slappasswd -s demo1234)|" "$PLANTILLAS/jalnovio.ldif" | slapadd -q -f "$L/slapd.conf"
  fi
  chown -R openldap:openldap "$L"
  slapd -f "$L/slapd.conf" -h "ldap://127.0.0.1:389/" -u openldap -g openldap
  esperar ldapsearch -x -LLL -H ldap://127.0.0.1:389 -b dc=jalnovio,dc=local -s base dn
fi

# 4. Servidor SFTP: usuario jalnovio enjaulado en $RAIZ; documentos en /documentos (su carpeta de inicio).
id jalnovio >/dev/null 2>&1 || useradd -M -d "$RAIZ" -s /usr/sbin/nologin jalnovio
echo 'jalnovio:jalnovio' | chpasswd
install -d -m 755 -o root -g root "$RAIZ"
install -d -m 755 -o jalnovio -g jalnovio "$RAIZ/documentos"
S="$ESTADO/ssh"
if ! vivo "$S/sshd.pid"; then
  install -d -m 700 "$S"
  install -d -m 755 /run/sshd
  [ -f "$S/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$S/ssh_host_ed25519_key"
  [ -f "$S/ssh_host_rsa_key" ] || ssh-keygen -q -t rsa -b 3072 -N '' -f "$S/ssh_host_rsa_key"
  sed -e "s|@ESTADO@|$ESTADO|g" -e "s|@RAIZ@|$RAIZ|g" "$PLANTILLAS/sshd_config" > "$S/sshd_config"
  /usr/sbin/sshd -f "$S/sshd_config"
  esperar vivo "$S/sshd.pid"
fi

# 5. Base intranet: se (re)carga con src/db/load.sh cuando falta o cambió algún fichero de src/db.
if [ -f src/db/load.sh ]; then
  huella=$(cat src/db/load.sh src/db/*.sql 2>/dev/null | sha256sum | cut -d' ' -f1)
  if [ "$(cat "$ESTADO/bd.sha256" 2>/dev/null)" != "$huella" ] || ! mysql -uroot -e "USE intranet" 2>/dev/null; then
    bash src/db/load.sh
    echo "$huella" > "$ESTADO/bd.sha256"
  fi
fi
# Carpetas remotas de la tabla rutas: absolutas dentro de la jaula, relativas bajo /documentos.
mysql -uroot -N -B intranet -e "SELECT DISTINCT ruta FROM rutas WHERE ruta <> ''" 2>/dev/null | while IFS= read -r ruta; do
  case "$ruta" in /*) d="$RAIZ$ruta" ;; *) d="$RAIZ/documentos/$ruta" ;; esac
  mkdir -p "$d" && chown jalnovio:jalnovio "$d"
done || true

echo "servicios.sh: MariaDB 127.0.0.1:3306, LDAP ldap://127.0.0.1:389, SFTP 127.0.0.1:2222 en marcha"
