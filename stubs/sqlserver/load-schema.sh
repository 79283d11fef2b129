#!/usr/bin/env bash
# Part of the SQL Server stand-in: (re)creates database $1 (default SellaDor) from 001_quadelio/sql/*.sql.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
dir=${SELLADOR_DB_DIR:-/var/tmp/sellador-sqlserver}
db=${1:-SellaDor}
{ echo "DROP DATABASE IF EXISTS \`$db\`; CREATE DATABASE \`$db\`; USE \`$db\`;"; cat "$here"/../../001_quadelio/sql/*.sql; } \
  | mariadb --defaults-file="$dir/my.cnf" -uroot
