#!/usr/bin/env bash
# Builds WSmobile and the smart11 stand-in into src/bin/, then serves src/ with
# fastcgi-mono-server4 behind nginx on 127.0.0.1:$PORT (default 8080). Ctrl-C stops both.
set -euo pipefail
cd "$(dirname "$0")"
RAIZ=$(pwd)
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
RUN="$RAIZ/.run"

dotnet build src/WSmobile.vbproj
dotnet build stubs/smart11/smart11.vbproj -o src/bin

mkdir -p "$RUN"
cat > "$RUN/nginx.conf" <<CONF
daemon off; pid $RUN/nginx.pid; error_log $RUN/nginx-error.log;
events {}
http { access_log off;
  server { listen 127.0.0.1:$PORT;
    location / { root $RAIZ/src; fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params; fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; } } }
CONF

# the working folder of the host is .run/: the stand-in writes the patient photos there
(cd "$RUN" && exec fastcgi-mono-server4 /applications=/:"$RAIZ/src" /socket=tcp:127.0.0.1:"$FCGI_PORT") &
FCGI=$!
nginx -c "$RUN/nginx.conf" &
NGINX=$!
trap 'kill $FCGI $NGINX 2>/dev/null; wait' EXIT
trap 'exit 0' INT TERM
echo "WSmobile: http://127.0.0.1:$PORT/MobileWebService.asmx (Ctrl-C to stop)"
wait
