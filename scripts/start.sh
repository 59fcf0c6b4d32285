#!/usr/bin/env bash
# Builds the site and brings up PostgreSQL (schema loaded on its first start), fastcgi-mono-server4
# and nginx on 127.0.0.1; the page is then at http://127.0.0.1:8080/Dialysis/PrintPreview.aspx.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
run="$root/run"
pgbin=/usr/lib/postgresql/15/bin
mkdir -p "$run"
"$root/scripts/stop.sh" >/dev/null 2>&1 || true

dotnet build "$root/src/App.vbproj" -nologo -v q

as_postgres() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
if [ ! -d "$run/pgdata" ]; then
    mkdir -p "$run/pgdata"
    [ "$(id -u)" = 0 ] && chown postgres "$run/pgdata"
    as_postgres "$pgbin/initdb" -D "$run/pgdata" -U postgres --auth=trust >/dev/null
    fresh=1
fi
as_postgres "$pgbin/pg_ctl" -D "$run/pgdata" -l "$run/pgdata/server.log" -w \
    -o "-h 127.0.0.1 -p 55432 -k /tmp" start >/dev/null
if [ "${fresh:-0}" = 1 ]; then
    psql -h 127.0.0.1 -p 55432 -U postgres -q -c "CREATE ROLE emr LOGIN PASSWORD 'emr'" -c "CREATE DATABASE dialysis OWNER emr"
    psql -h 127.0.0.1 -p 55432 -U emr -d dialysis -q -v ON_ERROR_STOP=1 -f "$root/db/schema.sql"
fi

MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 \
    >"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"

cat >"$run/nginx.conf" <<NGINX
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 64; }
http {
    include /etc/nginx/mime.types;
    access_log off;
    client_body_temp_path $run/nginx-tmp;
    fastcgi_temp_path $run/nginx-tmp;
    proxy_temp_path $run/nginx-tmp;
    uwsgi_temp_path $run/nginx-tmp;
    scgi_temp_path $run/nginx-tmp;
    server {
        listen 127.0.0.1:8080;
        root $root/src;
        charset utf-8;
        location ~ ^/(bin|obj)/ { deny all; }
        location ~ (\.aspx|\.axd)\$ {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
NGINX
mkdir -p "$run/nginx-tmp"
nginx -c "$run/nginx.conf"

for _ in $(seq 1 60); do
    curl -sf -o /dev/null "http://127.0.0.1:8080/SignIn.aspx" && exit 0
    sleep 1
done
echo "the site did not answer; see $run/fastcgi.log" >&2
exit 1
