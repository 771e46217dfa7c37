#!/usr/bin/env bash
# Builds the site, starts MariaDB, creates the database, user and table where absent,
# then serves src/ through fastcgi-mono-server4 behind nginx on http://127.0.0.1:8080/.
# Stored settings are kept; running it again restarts the web servers only.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
mkdir -p .run
dotnet build src/App.vbproj

mariadb-admin ping >/dev/null 2>&1 || service mariadb start
# Database, user and password as in src/Web.config.
mariadb <<'SQL'
CREATE DATABASE IF NOT EXISTS pos;
CREATE USER IF NOT EXISTS 'pos'@'127.0.0.1' IDENTIFIED BY 'pos';
GRANT ALL ON pos.* TO 'pos'@'127.0.0.1';
SQL
mariadb pos < src/schema.sql

if [ -f .run/fastcgi.pid ] && kill "$(cat .run/fastcgi.pid)" 2>/dev/null; then tail --pid="$(cat .run/fastcgi.pid)" -f /dev/null; fi
setsid fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 \
  >.run/fastcgi.log 2>&1 </dev/null &
echo $! > .run/fastcgi.pid
if [ -f .run/nginx.pid ] && kill -0 "$(cat .run/nginx.pid)" 2>/dev/null; then
  nginx -p "$root/" -c nginx.conf -s reload
else
  nginx -p "$root/" -c nginx.conf
fi

# The first request compiles the page; wait for it.
for _ in $(seq 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/preferencedata.aspx && break
  sleep 1
done
curl -sf -o /dev/null http://127.0.0.1:8080/preferencedata.aspx
echo "Serving http://127.0.0.1:8080/preferencedata.aspx"
