#!/usr/bin/env bash
# Stops the SQL Server stand-in started by start.sh.
dir=${SELLADOR_DB_DIR:-/var/tmp/sellador-sqlserver}
if [ -f "$dir/mariadbd.pid" ]; then
  pid=$(cat "$dir/mariadbd.pid"); kill "$pid" 2>/dev/null || true
  while kill -0 "$pid" 2>/dev/null; do sleep 0.5; done
fi
echo "SQL Server stand-in stopped"
