#!/usr/bin/env bash
# Builds the site if needed and serves it on http://127.0.0.1:$PORT/ (default 8080) with Mono's
# FastCGI server behind nginx, until stopped (Ctrl+C or SIGTERM), then stops both.
# PORT and DATA (the mail server's data folder, default ./data) override the defaults.
set -eu
ROOT=$(cd "$(dirname "$0")" && pwd)
PORT=${PORT:-8080}
DATA=${DATA:-$ROOT/data}
[ -f "$ROOT/src/bin/CylaTiaClientsWebAdmin.dll" ] || dotnet build "$ROOT/src/CylaTiaClientsWebAdmin.vbproj"
mkdir -p "$DATA"
RUN=$(mktemp -d)
# nginx's workers must reach the FastCGI socket in this private folder: run them as this user.
cat > "$RUN/nginx.conf" <<CONF
$([ "$(id -u)" = 0 ] && echo "user root;")
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_max_body_size 20m;
  client_body_temp_path $RUN/body;
  fastcgi_temp_path $RUN/fastcgi;
  proxy_temp_path $RUN/proxy;
  uwsgi_temp_path $RUN/uwsgi;
  scgi_temp_path $RUN/scgi;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass unix:$RUN/fastcgi.sock;
    }
  }
}
CONF
APPDIR="$ROOT/src/bin"
MONO_IOMAP=all CYLATIA_DATA="$DATA" PATH="$APPDIR:$PATH" \
  fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=unix:"$RUN/fastcgi.sock" /printlog=false > "$RUN/fastcgi.log" 2>&1 &
FASTCGI=$!
nginx -c "$RUN/nginx.conf" -p "$RUN" &
NGINX=$!
stop() { kill "$NGINX" "$FASTCGI" 2>/dev/null || true; wait 2>/dev/null || true; rm -rf "$RUN"; }
trap 'stop; exit 0' INT TERM
trap stop EXIT
echo "Serving http://127.0.0.1:$PORT/ (data: $DATA)"
wait
