#!/usr/bin/env bash
# Builds the page and its stand-ins, then starts the SQL Server stand-in (port 1433, schema loaded),
# the page under fastcgi-mono-server4 and nginx: http://127.0.0.1:$PORT/Default.aspx
# ./start.sh stop ends them; ./start.sh install only installs Mono, its FastCGI server and nginx.
# APP (folder of the page), PORT, RUN (state folder), NOBUILD=1 and NOSQL=1 (no stand-in) let the tests start other copies.
set -e
cd "$(dirname "$0")"
APP=${APP:-$PWD/src}; PORT=${PORT:-8080}; RUN=${RUN:-/tmp/siepdvweb}
mkdir -p "$RUN"
for f in "$RUN"/*.pid; do [ -f "$f" ] && { kill "$(cat "$f")" 2>/dev/null || true; rm -f "$f"; }; done
[ "$1" = stop ] && exit 0
command -v fastcgi-mono-server4 >/dev/null && command -v nginx >/dev/null ||
    { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete mono-fastcgi-server4 nginx-light; } >&2
[ "$1" = install ] && exit 0

[ "$NOBUILD" = 1 ] || dotnet build SiePdvWeb.slnx -v q -nologo >&2
if [ "$NOSQL" != 1 ]; then
    SCHEMA=; [ -f "$RUN/BDPdv.db" ] || SCHEMA=src/App_Data/BDPdv.sql
    mono stubs/SqlSvr/bin/SqlSvr.exe 1433 "$RUN/BDPdv.db" $SCHEMA >"$RUN/sql.log" 2>&1 &
    echo $! >"$RUN/sql.pid"
fi
FCGI=$((PORT + 1000))
cat >"$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.run;
error_log $RUN/nginx.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN; fastcgi_temp_path $RUN; proxy_temp_path $RUN; uwsgi_temp_path $RUN; scgi_temp_path $RUN;
    server {
        listen 127.0.0.1:$PORT;
        root $APP;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$FCGI;
            fastcgi_read_timeout 300s;
        }
    }
}
CONF
(cd "$RUN" && MONO_IOMAP=all exec fastcgi-mono-server4 /applications=/:"$APP" /socket=tcp:127.0.0.1:$FCGI >"$RUN/fcgi.log" 2>&1) &
echo $! >"$RUN/fcgi.pid"
nginx -c "$RUN/nginx.conf" &
echo $! >"$RUN/nginx.pid"
echo "http://127.0.0.1:$PORT/Default.aspx (./start.sh stop ends it)"
