#!/usr/bin/env bash
# Starts MariaDB if it is not running, creates the databases from db/, builds the site and serves src/
# with fastcgi-mono-server4 behind nginx on http://127.0.0.1:${PORT:-8080}/ (loopback only).
set -euo pipefail
cd "$(dirname "$0")"
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
if ! mysqladmin ping --silent 2>/dev/null; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    (mysqld_safe --bind-address=127.0.0.1 >/dev/null 2>&1 &)
    for _ in $(seq 60); do mysqladmin ping --silent 2>/dev/null && break; sleep 1; done
fi
for script in db/*.sql; do mysql < "$script"; done
dotnet build src/App.vbproj -nologo -v q
mkdir -p run/tmp
for pidfile in run/fastcgi.pid run/nginx.pid; do
    [ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
done
sleep 1
sed -e "s/@PORT@/$PORT/" -e "s/@FCGI_PORT@/$FCGI_PORT/" conf/nginx.conf > run/nginx.conf
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:"$FCGI_PORT" > run/fastcgi.log 2>&1 &
echo $! > run/fastcgi.pid
nginx -p "$PWD/run" -c "$PWD/run/nginx.conf"
for _ in $(seq 60); do
    curl -sf -o /dev/null "http://127.0.0.1:$PORT/purchaseviewbrowsereport.aspx" && break
    sleep 2
done
echo "Site: http://127.0.0.1:$PORT/purchaseviewbrowsereport.aspx"
