#!/usr/bin/env bash
# Starts the back end on 127.0.0.1: PostgreSQL and the SQL Server stand-in (stubs/TdsServer),
# fastcgi-mono-server4 with the site (001_EsfaServicioWebServices/src) and the ERP stand-in
# (stubs/ErpService at /erp), behind nginx on HTTP_PORT. Build first (build.sh).
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
. "$root/settings.env"
mkdir -p "$RUN_DIR"
export MONO_IOMAP=all

if [ -x "$root/stubs/TdsServer/start.sh" ]; then "$root/stubs/TdsServer/start.sh"; fi

site="$root/001_EsfaServicioWebServices/src"
for d in Include/Schema include/xml inbox/incoming inbox/pending tickets dbs/IN dbs/OUT ctrimgs; do
  mkdir -p "$site/$d"
done

if [ -f "$RUN_DIR/fcgi.pid" ] && kill -0 "$(cat "$RUN_DIR/fcgi.pid")" 2>/dev/null; then
  kill "$(cat "$RUN_DIR/fcgi.pid")"; sleep 1
fi
nohup fastcgi-mono-server4 "/applications=/:$site/,/erp:$root/stubs/ErpService/" \
  "/socket=tcp:127.0.0.1:$FCGI_PORT" > "$RUN_DIR/fcgi.log" 2>&1 &
echo $! > "$RUN_DIR/fcgi.pid"

cat > "$RUN_DIR/nginx.conf" <<NGINX
worker_processes 1;
pid $RUN_DIR/nginx.pid;
error_log $RUN_DIR/nginx-error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_max_body_size 100m;
  client_body_temp_path $RUN_DIR/nginx-body;
  fastcgi_temp_path $RUN_DIR/nginx-fcgi;
  fastcgi_read_timeout 600s;
  server {
    listen 127.0.0.1:$HTTP_PORT;
    root $site;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
NGINX
if [ -f "$RUN_DIR/nginx.pid" ] && kill -0 "$(cat "$RUN_DIR/nginx.pid")" 2>/dev/null; then
  nginx -c "$RUN_DIR/nginx.conf" -s reload
else
  nginx -c "$RUN_DIR/nginx.conf"
fi

# wait until the site answers (the first request compiles the .asmx)
for i in $(seq 1 60); do
  if curl -sf -o /dev/null "http://127.0.0.1:$HTTP_PORT/WsTest.asmx?wsdl"; then
    echo "site up on http://127.0.0.1:$HTTP_PORT/"; exit 0
  fi
  sleep 1
done
echo "site did not answer; see $RUN_DIR/fcgi.log" >&2
exit 1
