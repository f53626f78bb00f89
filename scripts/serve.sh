#!/bin/sh
# Serves the built web application (pop3_aspnet/src) at http://127.0.0.1:PORT/ (8080 unless
# given) with fastcgi-mono-server4 behind nginx, until Ctrl-C or a signal stops both.
ROOT=$(cd "$(dirname "$0")/../pop3_aspnet/src" && pwd)
PORT=${1:-8080}
RUN=/tmp/pop3aspnet-web-$PORT
mkdir -p $RUN
cat > $RUN/nginx.conf <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
    location / {
      root $ROOT;
      fastcgi_pass 127.0.0.1:$((PORT + 1000));
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/:$ROOT/ /socket=tcp:127.0.0.1:$((PORT + 1000)) &
FASTCGI=$!
nginx -c $RUN/nginx.conf &
NGINX=$!
trap 'kill $FASTCGI $NGINX 2>/dev/null' INT TERM EXIT
wait
