#!/usr/bin/env bash
# Installs what the site needs, builds it, starts PostgreSQL with the schema loaded, and serves
# the page through fastcgi-mono-server4 behind nginx on 127.0.0.1:$PORT (8080 unless set).
# FRESH_DATABASE=1 drops the database first, as the test command does.
set -euo pipefail
cd "$(dirname "$0")"
root=$(pwd)
run=$root/.run
port=${PORT:-8080}

if ! which fastcgi-mono-server4 nginx pg_ctlcluster x86_64-w64-mingw32-windres cpp >/dev/null; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -yq mono-complete mono-fastcgi-server4 nginx postgresql \
        binutils-mingw-w64-x86-64 cpp
fi
npm install --no-audit --no-fund --silent
dotnet build src/App.vbproj -c Release -nologo -v q

cluster=$(pg_lsclusters -h | awk 'NR == 1 { print $1 " " $2 }')
pg_ctlcluster $cluster start 2>/dev/null || true
psql_admin() { su postgres -c "psql -qtAX -v ON_ERROR_STOP=1 $*"; }
if [ "${FRESH_DATABASE:-0}" = 1 ]; then
    psql_admin "-c 'DROP DATABASE IF EXISTS passport WITH (FORCE)'"
fi
[ -n "$(psql_admin "-c \"SELECT 1 FROM pg_roles WHERE rolname = 'passport'\"")" ] ||
    psql_admin "-c \"CREATE ROLE passport LOGIN PASSWORD 'passport'\""
if [ -z "$(psql_admin "-c \"SELECT 1 FROM pg_database WHERE datname = 'passport'\"")" ]; then
    psql_admin "-c 'CREATE DATABASE passport OWNER passport'"
    PGPASSWORD=passport psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U passport -d passport -f src/schema.sql
fi

mkdir -p "$run"
for pidfile in "$run"/*.pid; do
    [ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
done
sleep 1
rm -f "$run"/*.pid "$run/fastcgi.sock"
nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=unix /filename="$run/fastcgi.sock" >"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"
cat >"$run/nginx.conf" <<CONF
user root;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    include /etc/nginx/mime.types;
    access_log $run/nginx-access.log;
    server {
        listen 127.0.0.1:$port;
        root $root/src;
        location /css/ {}
        location /node_modules/ { root $root; }
        location = /CSS/jquery.datetimepicker.css {
            alias $root/node_modules/jquery-datetimepicker/build/jquery.datetimepicker.min.css;
        }
        location = /jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css {
            alias $root/node_modules/jquery-ui/dist/themes/cupertino/jquery-ui.min.css;
        }
        location /jqueryui/css/cupertino/ { alias $root/node_modules/jquery-ui/dist/themes/cupertino/; }
        location / {
            fastcgi_pass unix:$run/fastcgi.sock;
            include /etc/nginx/fastcgi_params;
            fastcgi_split_path_info ^(.+?\.aspx)(/.*)\$;
            fastcgi_param PATH_INFO \$fastcgi_path_info;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
nginx -c "$run/nginx.conf"
for i in $(seq 60); do
    [ -S "$run/fastcgi.sock" ] && break
    sleep 1
done
echo "Serving http://127.0.0.1:$port/SignIn.aspx?ReturnUrl=/EMR/DiabeticPassport.aspx%3Fpt_no%3DPATIENT%26DoCode%3DDOCTOR"
