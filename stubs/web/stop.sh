#!/usr/bin/env bash
# Stops nginx and Mono's FastCGI server started by start.sh (not the SQL Server stand-in).
dir=${SELLADOR_WEB_DIR:-/var/tmp/sellador-web}
for f in nginx fastcgi; do
  [ -f "$dir/$f.pid" ] || continue
  pid=$(cat "$dir/$f.pid"); kill "$pid" 2>/dev/null || true
  while kill -0 "$pid" 2>/dev/null; do sleep 0.5; done
  rm -f "$dir/$f.pid"
done
echo "Web application stopped"
