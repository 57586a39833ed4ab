#!/bin/bash
# Builds the page, starts PostgreSQL with db/schema.sql loaded, and serves site/ through
# fastcgi-mono-server4 behind nginx on 127.0.0.1:$PORT (8080). Prints the page's address.
set -e
cd "$(dirname "$0")/.."
ROOT=$PWD RUN=$PWD/.run PORT=${PORT:-8080} FCGI_PORT=${FCGI_PORT:-9000}
mkdir -p "$RUN"

dotnet build src/App.vbproj -nologo -v q >"$RUN/build.log" || { cat "$RUN/build.log"; exit 1; }

pg_ctlcluster 15 main status >/dev/null 2>&1 || pg_ctlcluster 15 main start
psql_pg() { su postgres -c "psql -q -v ON_ERROR_STOP=1 $*"; }
psql_pg "-tc \"SELECT 1 FROM pg_roles WHERE rolname='pharmacy'\"" | grep -q 1 ||
    psql_pg "-c \"CREATE ROLE pharmacy LOGIN PASSWORD 'pharmacy'\""
psql_pg "-tc \"SELECT 1 FROM pg_database WHERE datname='pharmacy'\"" | grep -q 1 ||
    psql_pg "-c \"CREATE DATABASE pharmacy OWNER pharmacy\""
PGPASSWORD=pharmacy psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U pharmacy pharmacy -f db/schema.sql

for f in "$RUN"/*.pid; do [ -f "$f" ] && { kill "$(cat "$f")" 2>/dev/null || true; rm -f "$f"; }; done
sleep 1
cat >"$RUN/nginx.conf" <<CONF
daemon on;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log $RUN/nginx-access.log;
    client_body_temp_path $RUN; fastcgi_temp_path $RUN;
    server {
        listen 127.0.0.1:$PORT;
        root $ROOT/site;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$ROOT/site" /socket=tcp:127.0.0.1:$FCGI_PORT \
    /logfile="$RUN/fastcgi.log" >"$RUN/fastcgi.out" 2>&1 &
echo $! >"$RUN/fastcgi.pid"
nginx -p "$RUN" -c "$RUN/nginx.conf"

URL=http://127.0.0.1:$PORT
for i in $(seq 60); do curl -sf "$URL/SignIn.axd" >/dev/null && break; sleep 1; done
curl -sf "$URL/SignIn.axd" >/dev/null || { echo "site did not start; see $RUN" >&2; exit 1; }
echo "$URL/Pharmacy/PrintPharmacy.aspx"
