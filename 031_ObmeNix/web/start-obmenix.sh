#!/bin/sh
# Starts ObmeNix (build it first: dotnet build 031_ObmeNix/web/ObmeNix.csproj): fastcgi-mono-server4 serves this folder
# (the web root: Global.asax, Web.config, bin/) on 127.0.0.1:$OBMENIX_FCGI_PORT (default 9086), and nginx passes http://127.0.0.1:$OBMENIX_PORT
# (default 8086) to it. Debian's xsp4 stops at start on this Mono (see README). Stop with: start-obmenix.sh stop
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
PORT=${OBMENIX_PORT:-8086}
FCGI=${OBMENIX_FCGI_PORT:-9086}
RUN=${OBMENIX_RUN:-/tmp/obmenix}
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
echo "ObmeNix on http://127.0.0.1:$PORT/"
