#!/usr/bin/env bash
# Starts MariaDB if it is not running and creates the databases and the user named in the settings.
set -e
DB_NAME=${DB_NAME:-autoprov}
if ! mysqladmin -uroot status >/dev/null 2>&1; then
  service mariadb start >/dev/null 2>&1 || (mysqld_safe >/dev/null 2>&1 &)
  for i in $(seq 1 30); do mysqladmin -uroot status >/dev/null 2>&1 && break; sleep 1; done
fi
# The code writes values that strict mode refuses (text into numeric columns, zero dates), as the
# MySQL servers it was written for accepted them: the server runs without strict mode.
mysql -uroot <<SQL
CREATE DATABASE IF NOT EXISTS \`$DB_NAME\`;
CREATE USER IF NOT EXISTS 'autoprov'@'localhost' IDENTIFIED BY 'autoprov';
CREATE USER IF NOT EXISTS 'autoprov'@'127.0.0.1' IDENTIFIED BY 'autoprov';
GRANT ALL ON *.* TO 'autoprov'@'localhost';
GRANT ALL ON *.* TO 'autoprov'@'127.0.0.1';
SET GLOBAL sql_mode = 'NO_ENGINE_SUBSTITUTION';
SQL
