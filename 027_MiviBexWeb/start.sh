#!/bin/sh
# Starts MiviBex.Web (build it first): Mono's ASP.NET host fastcgi-mono-server4 on 127.0.0.1:<fcgi port>
# behind nginx on 127.0.0.1:<http port> (Debian's xsp4 does not start on this Mono).
# The native stand-ins in bin (libkernel32.so) are found through LD_LIBRARY_PATH: ASP.NET runs shadow copies of the dlls.
#   027_MiviBexWeb/start.sh [http port, default 8090] [fcgi port, default 9090]   -> prints the two pids
#   027_MiviBexWeb/start.sh stop [http port]
# SITE=<folder> hosts a copy of the site (Web.config, Global.asax, Views, bin) instead of 027_MiviBexWeb/src.
HTTP=${1:-8090}
if [ "$1" = stop ]; then
  HTTP=${2:-8090}; kill $(cat /tmp/mivibex-$HTTP/pids) 2>/dev/null; exit 0
fi
FCGI=${2:-9090}
SITE=${SITE:-$(cd "$(dirname "$0")/src" && pwd)}
RUN=/tmp/mivibex-$HTTP
mkdir -p $RUN
cat > $RUN/nginx.conf <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/error.log;
events { }
http {
  access_log off;
  client_body_temp_path $RUN/body; fastcgi_temp_path $RUN/fastcgi;
  proxy_temp_path $RUN/proxy; uwsgi_temp_path $RUN/uwsgi; scgi_temp_path $RUN/scgi;
  client_max_body_size 100m;
  server {
    listen 127.0.0.1:$HTTP;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FCGI;
    }
  }
}
CONF
LD_LIBRARY_PATH=$SITE/bin MONO_IOMAP=all fastcgi-mono-server4 /applications=/:$SITE /socket=tcp:127.0.0.1:$FCGI > $RUN/fastcgi.log 2>&1 &
echo $! > $RUN/pids
nginx -c $RUN/nginx.conf > $RUN/nginx.log 2>&1 &
echo $! >> $RUN/pids
cat $RUN/pids
