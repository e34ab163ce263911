#!/bin/sh
# Starts EsWeb (build it first: dotnet build 050_EsWeb/src/EsWeb.csproj): fastcgi-mono-server4 serves this folder
# (the web root: Global.asax, Web.config, bin/) on 127.0.0.1:$ESWEB_FCGI_PORT (default 9085), and nginx passes http://127.0.0.1:$ESWEB_PORT
# (default 8085) to it. Debian's xsp4 stops at start on this Mono (see README). The native stand-ins in bin
# (libkernel32.so) are found through LD_LIBRARY_PATH, as ASP.NET runs shadow copies. Stop with: start-esweb.sh stop
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
PORT=${ESWEB_PORT:-8085}
FCGI=${ESWEB_FCGI_PORT:-9085}
RUN=${ESWEB_RUN:-/tmp/esweb}
mkdir -p "$RUN"
if [ "$1" = stop ]; then
    [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" || true
    [ -f "$RUN/fastcgi.pid" ] && kill "$(cat "$RUN/fastcgi.pid")" || true
    exit 0
fi
cat > "$RUN/nginx.conf" <<NGINX
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 64; }
http {
    access_log $RUN/nginx-access.log;
    client_body_temp_path $RUN/body;
    fastcgi_temp_path $RUN/fastcgi_temp;
    client_max_body_size 100m;
    server {
        listen 127.0.0.1:$PORT;
        underscores_in_headers on;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGI;
        }
        root $ROOT;
    }
}
NGINX
LD_LIBRARY_PATH="$ROOT/bin" MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$ROOT" /socket=tcp:127.0.0.1:$FCGI \
    /printlog=True /loglevels=Standard /logfile="$RUN/fastcgi.log" > "$RUN/fastcgi.out" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
sleep 2
nginx -c "$RUN/nginx.conf"
echo "EsWeb on http://127.0.0.1:$PORT/"
