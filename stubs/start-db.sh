#!/usr/bin/env bash
# Part of the stand-in for SQL Server: installs MariaDB from Debian's packages when it is missing,
# starts it, creates the connecting user and loads the ade schema (src/ade.sql).
set -euo pipefail
cd "$(dirname "$0")/.."
user=${DORLELIN_DB_USER:-dorlelin}
passwd=${DORLELIN_DB_PASSWORD:-dorlelin}
if ! command -v mariadbd >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi
mariadb-admin ping >/dev/null 2>&1 || service mariadb start
mariadb -u root < src/ade.sql
mariadb -u root <<SQL
CREATE USER IF NOT EXISTS '$user'@'localhost' IDENTIFIED BY '$passwd';
GRANT ALL ON ade.* TO '$user'@'localhost';
SQL
