#!/bin/sh
# Starts the ESWeb10 site (the VB WebForms site: 011_ESWeb10/src, whose App.vbproj builds bin/ESWeb10.dll) in
# Debian's fastcgi-mono-server4 behind nginx, on http://127.0.0.1:$ESWEB10_PORT/ (8091 unless set).
# The native stand-ins in bin (libkernel32.so) are found through LD_LIBRARY_PATH, as ASP.NET runs shadow copies.
# Stop it with: start-esweb10.sh stop
set -e
root=${ESWEB10_ROOT:-$(cd "$(dirname "$0")/src" && pwd)}
port=${ESWEB10_PORT:-8091}
run=${ESWEB10_RUN:-/tmp/esweb10}
# The pages write the files they hand out (verify-code pictures, exports) into the site's chart folder.
mkdir -p "$run" "$root/chart"
if [ "$1" = "stop" ]; then
    [ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null || true
    [ -f "$run/fcgi.pid" ] && kill "$(cat "$run/fcgi.pid")" 2>/dev/null || true
    exit 0
fi
cat > "$run/nginx.conf" <<EOF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log $run/nginx-access.log;
    client_body_temp_path $run;
    fastcgi_temp_path $run;
    server {
        listen 127.0.0.1:$port;
        root $root;
        location / {
            fastcgi_pass unix:$run/fcgi.sock;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
EOF
rm -f "$run/fcgi.sock"
LD_LIBRARY_PATH="$root/bin" MONO_IOMAP=all nohup fastcgi-mono-server4 --applications=/:"$root" --socket=unix --filename="$run/fcgi.sock" \
    > "$run/fcgi.log" 2>&1 &
echo $! > "$run/fcgi.pid"
i=0
while [ ! -S "$run/fcgi.sock" ] && [ $i -lt 100 ]; do sleep 0.1; i=$((i + 1)); done
chmod 666 "$run/fcgi.sock"
nginx -c "$run/nginx.conf"
echo "ESWeb10 on http://127.0.0.1:$port/"
