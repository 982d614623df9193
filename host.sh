#!/usr/bin/env bash
# Serves a site folder at http://127.0.0.1:PORT/ with fastcgi-mono-server4 behind nginx, until it is
# stopped (Ctrl-C or a signal), then stops both.   usage: bash host.sh SITE_FOLDER PORT
set -eu
site=$(cd "$1" && pwd) port=$2 run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off; pid $run/nginx.pid; error_log $run/error.log;
events {}
http {
  access_log off; client_body_temp_path $run; fastcgi_temp_path $run;
  server {
    listen 127.0.0.1:$port; root $site;
    location / {
      include /etc/nginx/fastcgi_params; fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$((port + 1000));
    }
  }
}
CONF
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$((port + 1000)) & fcgi=$!
nginx -c "$run/nginx.conf" & web=$!
trap 'kill $fcgi $web 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
wait
