#!/usr/bin/env bash
# On a fresh Debian machine, as root: installs what is missing, starts MariaDB on this machine,
# creates the test database and user, and builds.
#   bash dev.sh test      runs all tests
#   bash dev.sh example   runs the example
# The MariaDB settings are environment variables; their defaults point at this machine.
set -euo pipefail
cd "$(dirname "$0")"
export HELPERS_DB_HOST="${HELPERS_DB_HOST:-127.0.0.1}" HELPERS_DB_PORT="${HELPERS_DB_PORT:-3306}"
export HELPERS_DB_NAME="${HELPERS_DB_NAME:-helpers_test}" HELPERS_DB_USER="${HELPERS_DB_USER:-helpers}" HELPERS_DB_PASSWORD="${HELPERS_DB_PASSWORD:-helpers}"

apt-get update -qq
DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-devel libmono-system-web4.0-cil libmono-sqlite4.0-cil mariadb-server >/dev/null

mariadb-admin ping >/dev/null 2>&1 || service mariadb start
for _ in $(seq 30); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
mariadb <<SQL
CREATE DATABASE IF NOT EXISTS \`$HELPERS_DB_NAME\`;
CREATE USER IF NOT EXISTS '$HELPERS_DB_USER'@'localhost' IDENTIFIED BY '$HELPERS_DB_PASSWORD';
CREATE USER IF NOT EXISTS '$HELPERS_DB_USER'@'%' IDENTIFIED BY '$HELPERS_DB_PASSWORD';
GRANT ALL ON \`$HELPERS_DB_NAME\`.* TO '$HELPERS_DB_USER'@'localhost';
GRANT ALL ON \`$HELPERS_DB_NAME\`.* TO '$HELPERS_DB_USER'@'%';
SQL

case "${1:-test}" in
  test) dotnet test HelpersBrileVia.sln ;;
  example) dotnet build example/Example.vbproj -v q -nologo && mono example/bin/Debug/net48/Example.exe ;;
  *) echo "usage: bash dev.sh test|example" >&2; exit 2 ;;
esac
