#!/usr/bin/env bash
# Carga la base de datos intranet de JalnoVio en un MariaDB local en marcha
# (root por el socket unix): borra y crea de nuevo la base, ejecuta en orden
# los src/db/NN_*.sql (esquema, vistas y funciones, procedimientos, catálogo;
# los demás .sql de db/ son scripts que lanza el programa) y crea el usuario de la aplicación (jalnovio/jalnovio,
# en localhost y 127.0.0.1, todos los privilegios sobre intranet).
# Uso: bash src/db/load.sh   (variables opcionales: MYSQL, DB_USER, DB_PASS)
set -euo pipefail
DIR="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
MYSQL="${MYSQL:-mysql -uroot}"
DB_USER="${DB_USER:-jalnovio}"
DB_PASS="${DB_PASS:-jalnovio}"

$MYSQL -e "DROP DATABASE IF EXISTS intranet;
  CREATE DATABASE intranet DEFAULT CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci;
  SET GLOBAL log_bin_trust_function_creators = 1;"
for f in "$DIR"/[0-9][0-9]_*.sql; do
    echo "load.sh: $(basename "$f")"
    $MYSQL --default-character-set=utf8mb4 --init-command="SET collation_connection=utf8mb4_unicode_ci" intranet < "$f"
done

$MYSQL <<SQL
CREATE USER IF NOT EXISTS '${DB_USER}'@'localhost' IDENTIFIED BY '${DB_PASS}';
CREATE USER IF NOT EXISTS '${DB_USER}'@'127.0.0.1' IDENTIFIED BY '${DB_PASS}';
ALTER USER '${DB_USER}'@'localhost' IDENTIFIED BY '${DB_PASS}';
ALTER USER '${DB_USER}'@'127.0.0.1' IDENTIFIED BY '${DB_PASS}';
GRANT ALL PRIVILEGES ON intranet.* TO '${DB_USER}'@'localhost';
GRANT ALL PRIVILEGES ON intranet.* TO '${DB_USER}'@'127.0.0.1';
FLUSH PRIVILEGES;
SQL
echo "load.sh: intranet cargada"
