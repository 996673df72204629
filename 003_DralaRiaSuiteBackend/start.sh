#!/bin/bash
# Starts the back end (src/ is the ASP.NET application root) under fastcgi-mono-server4 behind nginx on 127.0.0.1 and prints its URL.
# APP_ROOT (default src/) is the application folder; PORT (default 8080) is nginx's port, FCGI_PORT (default PORT+1) the FastCGI one; "start.sh stop" stops both.
set -e
cd "${APP_ROOT:-$(dirname "$0")/src}"
PORT=${PORT:-8080}; FCGI_PORT=${FCGI_PORT:-$((PORT + 1))}; RUN=/tmp/dralaria-backend-$PORT
if [ "$1" = stop ]; then
  nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
  kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null || true
  exit 0
fi
[ -f bin/DralaRiaSuiteBackend.dll ] || dotnet build -v q DralaRiaSuiteBackend.vbproj >&2
mkdir -p "$RUN"
cat > "$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/body; fastcgi_temp_path $RUN/fastcgi; proxy_temp_path $RUN/proxy; uwsgi_temp_path $RUN/uwsgi; scgi_temp_path $RUN/scgi;
  server {
    listen 127.0.0.1:$PORT;
    root $PWD;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
MONO_IOMAP=all setsid fastcgi-mono-server4 /applications=/:"$PWD" /socket=tcp:127.0.0.1:$FCGI_PORT > "$RUN/fastcgi.log" 2>&1 < /dev/null &
echo $! > "$RUN/fastcgi.pid"
nginx -c "$RUN/nginx.conf"
echo "http://127.0.0.1:$PORT/"
