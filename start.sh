#!/usr/bin/env bash
# Starts the site in the foreground: nginx on 127.0.0.1:PORT (default 8080) hands every request to
# fastcgi-mono-server4, which serves src/ as the application /platform/apps/editor.
# The upload page is then http://127.0.0.1:PORT/platform/apps/editor/aspx/upload.aspx
set -eu
port=${1:-8080}
root=$(cd "$(dirname "$0")" && pwd)
run=/tmp/editor-site-$port
rm -rf "$run" && mkdir -p "$run"
cat > "$run/nginx.conf" <<CONF
user root;
worker_processes 1;
error_log $run/error.log;
pid $run/nginx.pid;
events {}
http {
  access_log off;
  client_max_body_size 64m;
  client_body_temp_path $run;
  fastcgi_temp_path $run;
  server {
    listen 127.0.0.1:$port;
    server_name 127.0.0.1;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param HTTP_HOST \$http_host;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass unix:$run/mono.sock;
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/platform/apps/editor:"$root/src" /socket=unix:"$run/mono.sock" &
mono=$!
trap 'kill $mono 2>/dev/null' EXIT
nginx -p "$run" -c "$run/nginx.conf" -g 'daemon off;'
