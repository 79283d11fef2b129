#!/usr/bin/env bash
# Stand-in for the SQL Server: a Debian MariaDB server on 127.0.0.1:1433, set up to take this
# program's T-SQL (see ../OleDb/OleDb.vb for what the client side translates). Its data folder
# lies outside the repository (SELLADOR_DB_DIR). On first start it creates the database master
# with sp_databases, the login sellador and the database SellaDor with the main code's schema
# (001_quadelio/sql/*.sql). Starting it again while it runs does nothing.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "$here/../.." && pwd)
dir=${SELLADOR_DB_DIR:-/var/tmp/sellador-sqlserver}
cnf=$dir/my.cnf
client=(mariadb --defaults-file="$cnf" -uroot)
if [ -f "$dir/mariadbd.pid" ] && kill -0 "$(cat "$dir/mariadbd.pid")" 2>/dev/null; then
  echo "SQL Server stand-in already runs (127.0.0.1:1433)"; exit 0
fi
mkdir -p "$dir"
cat > "$cnf" <<CNF
[client]
socket=$dir/mariadbd.sock
[mariadbd]
user=root
datadir=$dir/data
socket=$dir/mariadbd.sock
pid-file=$dir/mariadbd.pid
bind-address=127.0.0.1
port=1433
sql_mode=MSSQL,NO_BACKSLASH_ESCAPES
lower_case_table_names=1
character-set-server=utf8mb4
collation-server=utf8mb4_general_ci
skip-log-bin
CNF
first=0
if [ ! -d "$dir/data/mysql" ]; then
  mariadb-install-db --defaults-file="$cnf" --auth-root-authentication-method=socket >"$dir/install.log" 2>&1
  first=1
fi
mariadbd --defaults-file="$cnf" >"$dir/mariadbd.log" 2>&1 &
for _ in $(seq 60); do "${client[@]}" -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
if [ $first = 1 ]; then
  "${client[@]}" <<'SQL'
DROP DATABASE IF EXISTS test;
CREATE DATABASE master;
CREATE PROCEDURE master.sp_databases()
  SELECT SCHEMA_NAME AS DATABASE_NAME, NULL AS DATABASE_SIZE, NULL AS REMARKS FROM information_schema.SCHEMATA
  WHERE SCHEMA_NAME NOT IN ('information_schema', 'mysql', 'performance_schema', 'sys') ORDER BY SCHEMA_NAME;
CREATE USER sellador@'127.0.0.1' IDENTIFIED BY 'DB_PASSWORD_PLACEHOLDER';
CREATE USER sellador@localhost IDENTIFIED BY 'DB_PASSWORD_PLACEHOLDER';
GRANT ALL ON *.* TO sellador@'127.0.0.1';
GRANT ALL ON *.* TO sellador@localhost;
SQL
  "$here/load-schema.sh" SellaDor
fi
echo "SQL Server stand-in runs on 127.0.0.1:1433 (data in $dir)"
