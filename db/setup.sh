#!/usr/bin/env bash
# Installs MariaDB from Debian's packages when missing, starts it without systemd, and (re)builds the
# TPDocumenti database from db/*.sql in name order. Database name: $TPDOC_DB (default TPDocumenti).
# The stand-in for SQL Server connects with user tpdoc, password tpdoc.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
db=${TPDOC_DB:-TPDocumenti}
if ! command -v mariadbd >/dev/null 2>&1; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq
  apt-get install -y -qq mariadb-server mariadb-client >/dev/null
fi
if ! mariadb-admin ping --silent >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (setsid mysqld_safe --user=mysql >/dev/null 2>&1 &)
  for _ in $(seq 1 60); do mariadb-admin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -e "CREATE USER IF NOT EXISTS 'tpdoc'@'localhost' IDENTIFIED BY 'tpdoc';
  CREATE USER IF NOT EXISTS 'tpdoc'@'127.0.0.1' IDENTIFIED BY 'tpdoc';
  GRANT ALL ON *.* TO 'tpdoc'@'localhost'; GRANT ALL ON *.* TO 'tpdoc'@'127.0.0.1';
  DROP DATABASE IF EXISTS \`$db\`; CREATE DATABASE \`$db\` CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;"
for f in "$here"/*.sql; do
  mariadb --database="$db" < "$f" || { echo "db/setup.sh: loading $(basename "$f") failed" >&2; exit 1; }
done
echo "db/setup.sh: database $db ready"
