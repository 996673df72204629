#!/bin/bash
# Starts Uniconnect behind nginx on 127.0.0.1: src/ is the application root of its .svc services, served by fastcgi-mono-server4; UniconnectRESTfulService,
# whose .svc Mono cannot serve, is opened by the example host (host/) at the same URL. Also starts the stand-in servers: Unilink on net.tcp://127.0.0.1:8734
# (Web.config's client endpoint) writing into $RUN/unilink, and the folder queues under src/App_Data/Queues.
# PORT (default 8090) is nginx's port, FCGI_PORT (default PORT+1) the FastCGI one, REST_PORT (default PORT+2) the example host's; "start.sh stop" stops them all.
set -e
cd "$(dirname "$0")/src"
PORT=${PORT:-8090}; FCGI_PORT=${FCGI_PORT:-$((PORT + 1))}; REST_PORT=${REST_PORT:-$((PORT + 2))}; RUN=/tmp/dralaria-uniconnect-$PORT
if [ "$1" = stop ]; then
  nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
  for p in fastcgi rest-host unilink; do kill "$(cat "$RUN/$p.pid" 2>/dev/null)" 2>/dev/null || true; done
  exit 0
fi
dotnet build -v q -nologo -o "$RUN/rest-host" ../host/UniconnectRestHost.vbproj >&2
dotnet build -v q -nologo -o "$RUN/unilink-server" ../../stubs/Unilink/Unilink.vbproj >&2
dotnet build -v q -nologo DralaRiaUniconnect.vbproj >&2
cp Web.config "$RUN/rest-host/UniconnectRestHost.exe.config"
mkdir -p App_Data/Queues/uniconnect App_Data/Queues/integrationcall
export MONO_IOMAP=all
setsid mono "$RUN/unilink-server/UnilinkServer.exe" net.tcp://127.0.0.1:8734/UnilinkService "$RUN/unilink" > "$RUN/unilink.log" 2>&1 < /dev/null &
echo $! > "$RUN/unilink.pid"
setsid mono "$RUN/rest-host/UniconnectRestHost.exe" "http://127.0.0.1:$REST_PORT/UniconnectRESTfulService.svc" > "$RUN/rest-host.log" 2>&1 < /dev/null &
echo $! > "$RUN/rest-host.pid"
cat > "$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_max_body_size 16m;
  client_body_temp_path $RUN/body; fastcgi_temp_path $RUN/fastcgi; proxy_temp_path $RUN/proxy; uwsgi_temp_path $RUN/uwsgi; scgi_temp_path $RUN/scgi;
  server {
    listen 127.0.0.1:$PORT;
    root $PWD;
    location /UniconnectRESTfulService.svc {
      proxy_pass http://127.0.0.1:$REST_PORT;
    }
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
setsid fastcgi-mono-server4 /applications=/:"$PWD" /socket=tcp:127.0.0.1:$FCGI_PORT > "$RUN/fastcgi.log" 2>&1 < /dev/null &
echo $! > "$RUN/fastcgi.pid"
nginx -c "$RUN/nginx.conf"
echo "http://127.0.0.1:$PORT/UniconnectRESTfulService.svc http://127.0.0.1:$PORT/UniconnectSOAPService.svc http://127.0.0.1:$PORT/UniconnectIntegrationService.svc (Unilink files: $RUN/unilink)"
