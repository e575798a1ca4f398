#!/usr/bin/env bash
# ./run.sh start: builds and starts the program on http://127.0.0.1:8080/inspection.aspx (the SQL
# Server stand-in with the sample data, then Mono's FastCGI server behind nginx) until Ctrl+C.
# ./run.sh test: the same in the background, then every test (one drives headless Chromium).
# Installs from Debian what a fresh machine lacks.
set -euo pipefail
cd "$(dirname "$0")"
top=$PWD
missing=""
packages="mono-devel mono-fastcgi-server4 nginx-light curl"
[ "${1:-start}" != test ] || packages="$packages chromium"
for package in $packages; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing
fi
dotnet build src/App.vbproj -v q -nologo
dotnet build stubs/SqlServer -c Release -o .run/sqlserver -v q -nologo
mkdir -p .run/nginx
cat > .run/nginx.conf <<EOF
daemon off;
pid $top/.run/nginx.pid;
error_log $top/.run/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $top/.run/nginx/body;
  fastcgi_temp_path $top/.run/nginx/fastcgi;
  proxy_temp_path $top/.run/nginx/proxy;
  uwsgi_temp_path $top/.run/nginx/uwsgi;
  scgi_temp_path $top/.run/nginx/scgi;
  server {
    listen 127.0.0.1:8080;
    root $top/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
EOF
trap 'kill $(jobs -p) 2>/dev/null || true' EXIT
dotnet .run/sqlserver/SqlServer.dll 1433 .run/data COMMON=db/COMMON.sql ENTRY1=db/ENTRY.sql,db/sample.sql &
fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000 > .run/fastcgi.log 2>&1 &
nginx -c "$top/.run/nginx.conf" &
for i in $(seq 120); do
  [ "$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/inspection.aspx)" = 200 ] && break
  sleep 1
done
if [ "${1:-start}" = test ]; then
  INSPECTION_DATA="$top/.run/data" dotnet test tests
else
  echo "Serving http://127.0.0.1:8080/inspection.aspx"
  wait
fi
