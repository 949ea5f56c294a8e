#!/usr/bin/env bash
# Starts MariaDB (schema loaded), fastcgi-mono-server4 and nginx on 127.0.0.1; settings in site.env.
set -e
cd "$(dirname "$0")"
source ./site.env
run=/tmp/licensing-site-$SITE_PORT
mkdir -p "$run"

if ! mysqladmin ping >/dev/null 2>&1; then
  (service mariadb start || (mysqld_safe >/dev/null 2>&1 &)) >/dev/null 2>&1
  for i in $(seq 30); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
[ -z "$DB_FRESH" ] || mysql -e "DROP DATABASE IF EXISTS $DB_NAME"
mysql -e "CREATE DATABASE IF NOT EXISTS $DB_NAME;
  CREATE USER IF NOT EXISTS 'autoprov'@'localhost' IDENTIFIED BY 'autoprov';
  CREATE USER IF NOT EXISTS 'autoprov'@'127.0.0.1' IDENTIFIED BY 'autoprov';
  GRANT ALL ON $DB_NAME.* TO 'autoprov'@'localhost';
  GRANT ALL ON $DB_NAME.* TO 'autoprov'@'127.0.0.1';"
mysql "$DB_NAME" < db/schema.sql

pkill -f "socket=tcp:127.0.0.1:$FCGI_PORT " || true
pkill -f "nginx -c $run/nginx.conf" || true
sleep 1
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$WEB_ROOT" /socket=tcp:127.0.0.1:$FCGI_PORT \
  /printlog=false >"$run/fcgi.log" 2>&1 &

cat >"$run/nginx.conf" <<CONF
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  include /etc/nginx/mime.types;
  access_log off;
  client_body_temp_path $run; proxy_temp_path $run; fastcgi_temp_path $run; uwsgi_temp_path $run; scgi_temp_path $run;
  server {
    listen 127.0.0.1:$SITE_PORT;
    root $WEB_ROOT;
    location /javascript/ { alias /usr/share/javascript/; }
    location /images/ { }
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_read_timeout 300;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
nginx -c "$run/nginx.conf"

url=http://127.0.0.1:$SITE_PORT
for i in $(seq 60); do curl -sf -o /dev/null "$url/editor/builder/error.aspx" && break; sleep 1; done
echo "Site: $url (web root $WEB_ROOT, database $DB_NAME)"
echo "  sign in (stand-in): $url/signin.ashx?guid=<agent>&type=SuperAdmin&rights=licensing_boxes_view,licensing_diagramUsers_show&ReturnUrl=<page>"
echo "  $url/editor/licensing/licenseCalculation2023bis.aspx"
echo "  $url/editor/licensing/licenseCalculation2023.aspx"
echo "  $url/handlers/licensing/licCalc2023_genPDF.ashx?form_data={\"ext_sch_def_guid\":…,\"year\":…,\"month\":…}"
echo "  $url/handlers/licensing/licCalc2023_dlPDF.ashx?guid=…&ext_sch_def_guid=…&y=…&m=…"
echo "  $url/handlers/licensing/licenseCalcHardCopies.ashx?cid=…&sid=…"
