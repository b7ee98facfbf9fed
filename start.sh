#!/usr/bin/env bash
# Builds the site and serves it at http://127.0.0.1:PORT/ (8080 unless given) until stopped.
# Usage: bash start.sh [PORT]
set -eu
here=$(cd "$(dirname "$0")" && pwd)
port=${1:-8080}
fcgi_port=$((port + 1000))
site=$here/src
dotnet build "$site/CustomerGrid.vbproj" -nologo -v q
[ -f "$site/webdb/Nwind.mdb" ] || sqlite3 "$site/webdb/Nwind.mdb" < "$site/webdb/Nwind.sql"
run=$(mktemp -d)
chmod 755 "$run"
mkdir -m 777 "$run/body" "$run/fastcgi"
sed -e "s|@RUN@|$run|g; s|@PORT@|$port|g; s|@FCGI_PORT@|$fcgi_port|g; s|@SITE@|$site|g" \
  "$here/conf/nginx.conf" > "$run/nginx.conf"
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
trap 'exit 143' INT TERM
fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$fcgi_port &
nginx -c "$run/nginx.conf" &
echo "Serving http://127.0.0.1:$port/"
wait
