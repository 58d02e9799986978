#!/bin/bash
# ./run.sh start: serves the page on http://127.0.0.1:$PORT (default 8080) until stopped.
# ./run.sh test: builds, serves, runs the tests and stops what it started.
set -e
cd "$(dirname "$0")"
PORT=${PORT:-8080}
export PORT
which fastcgi-mono-server4 nginx pg_ctlcluster >/dev/null || {
  apt-get update && apt-get install -y --no-install-recommends mono-devel mono-fastcgi-server4 nginx-light postgresql; }
pg_ctlcluster 15 main start 2>/dev/null || true
su postgres -c "psql -q -c 'DROP DATABASE IF EXISTS hosts' -c 'DROP ROLE IF EXISTS hosts' \
  -c \"CREATE ROLE hosts LOGIN PASSWORD 'hosts'\" -c 'CREATE DATABASE hosts OWNER hosts'"
PGPASSWORD=hosts psql -q -h 127.0.0.1 -U hosts -d hosts -v ON_ERROR_STOP=1 -f src/App_Data/schema.sql
dotnet build src/App.vbproj
cat > /tmp/hosts-nginx.conf <<CONF
pid /tmp/hosts-nginx.pid;
error_log /tmp/hosts-nginx.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
    root $PWD/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$((PORT + 1));
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/:$PWD/src /socket=tcp:127.0.0.1:$((PORT + 1)) >/tmp/hosts-mono.log 2>&1 &
trap "kill $! 2>/dev/null; nginx -c /tmp/hosts-nginx.conf -s stop 2>/dev/null" EXIT
if [ "$1" = test ]; then
  nginx -c /tmp/hosts-nginx.conf
  until curl -sf -o /dev/null 127.0.0.1:$PORT/signin.ashx; do sleep 1; done
  dotnet test tests
else
  echo "Open http://127.0.0.1:$PORT/hosts/addhoststofolder.aspx?NavigatedFrom=HostsNavTree&HostID=100"
  nginx -c /tmp/hosts-nginx.conf -g 'daemon off;'
fi
