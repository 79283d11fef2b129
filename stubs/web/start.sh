#!/usr/bin/env bash
# Builds both parts, starts the SQL Server stand-in and serves 002_obdeza/src on http://127.0.0.1:8080/
# with Mono's FastCGI server (127.0.0.1:9080) behind nginx. Runtime files lie in SELLADOR_WEB_DIR
# (default /var/tmp/sellador-web). Stop with stop.sh (which leaves the SQL Server stand-in running).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "$here/../.." && pwd)
dir=${SELLADOR_WEB_DIR:-/var/tmp/sellador-web}
dotnet build "$root/SellaDor.slnx" -nologo -v q
"$root/stubs/sqlserver/start.sh"
"$here/stop.sh" >/dev/null
mkdir -p "$dir"
PATH="$here:$PATH" MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$root/002_obdeza/src" \
  /socket=tcp:127.0.0.1:9080 </dev/null >"$dir/fastcgi.log" 2>&1 &
echo $! >"$dir/fastcgi.pid"
sed "s#@DIR@#$dir#g; s#@SITE@#$root/002_obdeza/src#" "$here/nginx.conf" >"$dir/nginx.conf"
nginx -c "$dir/nginx.conf" -e "$dir/nginx-error.log"
for _ in $(seq 60); do curl -sfo /dev/null http://127.0.0.1:8080/GeneralRegistration.asmx && break; sleep 1; done
echo "Web application runs on http://127.0.0.1:8080/ (logs in $dir)"
