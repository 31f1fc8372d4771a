#!/usr/bin/env bash
# Starts MariaDB (with the schema and the sample data), the Mono FastCGI server and nginx,
# and serves the page on http://127.0.0.1:${PORT:-8080}/
set -e
top=$(cd "$(dirname "$0")/.." && pwd)
port=${PORT:-8080}
fcgi=${FCGI_PORT:-9000}
export MONO_IOMAP=all

mysqladmin ping >/dev/null 2>&1 || service mariadb start >/dev/null
mysql -e "CREATE DATABASE IF NOT EXISTS inventory CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'inventory'@'127.0.0.1' IDENTIFIED BY 'inventory';
  GRANT ALL ON inventory.* TO 'inventory'@'127.0.0.1';"
mysql inventory < "$top/src/App_Data/schema.sql"
mysql inventory < "$top/src/stubs/sample-data.sql"

[ -f "$top/src/bin/App.dll" ] || dotnet build "$top/src/App.vbproj" -nologo -v q

pkill -f "fastcgi-mono-server4.*tcp:127.0.0.1:$fcgi" && sleep 1 || true
[ -f /tmp/inventory-nginx.pid ] && nginx -c /tmp/inventory-nginx.conf -s stop 2>/dev/null && sleep 1 || true
cat > /tmp/inventory-nginx.conf <<CONF
pid /tmp/inventory-nginx.pid;
error_log /tmp/inventory-nginx-error.log;
events {}
http {
  access_log off;
  client_max_body_size 10m;
  server {
    listen 127.0.0.1:$port;
    root $top/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$fcgi;
    }
  }
}
CONF
(setsid fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:$fcgi > /tmp/inventory-fastcgi.log 2>&1 &)
nginx -c /tmp/inventory-nginx.conf
for i in $(seq 120); do
  curl -sf -o /dev/null "http://127.0.0.1:$port/stubs/SignIn.aspx" && break; sleep 1
done
echo "Serving: open http://127.0.0.1:$port/stubs/SignIn.aspx?StaffID=2 to sign in as staff 2"
