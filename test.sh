#!/usr/bin/env bash
# The test command: installs what is missing, starts MariaDB (registered under the ODBC driver name
# that Database.vb asks for) and Xvfb, then runs the tests. Safe to run twice.
set -euo pipefail
cd "$(dirname "$0")"

PACKAGES="mono-complete xvfb xauth unixodbc odbc-mariadb mariadb-server"
MISSING=""
for p in $PACKAGES; do dpkg -s "$p" >/dev/null 2>&1 || MISSING="$MISSING $p"; done
if [ -n "$MISSING" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $MISSING >/dev/null
fi

if ! odbcinst -q -d -n "MySQL ODBC 3.51 Driver" >/dev/null 2>&1; then
  printf '[MySQL ODBC 3.51 Driver]\nDriver=libmaodbc.so\n' > /tmp/universal4-odbc.ini
  odbcinst -i -d -f /tmp/universal4-odbc.ini >/dev/null
fi

mysqladmin ping >/dev/null 2>&1 || service mariadb start >/dev/null
mysql <<'SQL'
CREATE DATABASE IF NOT EXISTS universal4;
CREATE USER IF NOT EXISTS 'u4'@'localhost' IDENTIFIED BY 'u4pass';
CREATE USER IF NOT EXISTS 'u4nopw'@'localhost';
GRANT ALL ON universal4.* TO 'u4'@'localhost';
GRANT ALL ON universal4.* TO 'u4nopw'@'localhost';
SQL

export DISPLAY=:99
if ! pgrep -f "Xvfb :99" >/dev/null; then
  Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  sleep 2
fi
export MONO_IOMAP=all

dotnet test tests
