#!/usr/bin/env bash
# Builds the site and starts MariaDB (schema loaded), fastcgi-mono-server4 and nginx on 127.0.0.1.
set -e
cd "$(dirname "$0")"
run=$PWD/.run
mkdir -p "$run"
dotnet build src/App.vbproj -nologo -v q
if [ ! -d "$run/db" ]; then
  mysql_install_db --no-defaults --user=root --datadir="$run/db" --auth-root-authentication-method=normal --skip-test-db >"$run/db.log"
fi
if ! pgrep -f "datadir=$run/db" >/dev/null; then
  setsid mariadbd --no-defaults --user=root --datadir="$run/db" --socket="$run/db.sock" --port=3306 --bind-address=127.0.0.1 --character-set-server=utf8mb4 >>"$run/db.log" 2>&1 &
fi
until mysql -uroot -S "$run/db.sock" -e '' 2>/dev/null; do sleep 1; done
mysql -uroot -S "$run/db.sock" -e "CREATE DATABASE IF NOT EXISTS pos;
  CREATE USER IF NOT EXISTS 'pos'@'127.0.0.1' IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO 'pos'@'127.0.0.1';"
mysql -uroot -S "$run/db.sock" pos <src/schema.sql
if ! pgrep -f "fastcgi-mono-server4.exe /applications=/:$PWD/src" >/dev/null; then
  MONO_IOMAP=all setsid fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 >"$run/fastcgi.log" 2>&1 &
fi
cat >"$run/nginx.conf" <<CONF
daemon off; pid $run/nginx.pid; error_log $run/nginx.log;
events {}
http {
  access_log off; client_max_body_size 200m; client_body_temp_path $run;
  server {
    listen 127.0.0.1:8080; root $PWD/src;
    location / {
      index addfile.aspx; fastcgi_pass 127.0.0.1:9000; include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; fastcgi_param PATH_INFO "";
    }
  }
}
CONF
pgrep -f "nginx -c $run/nginx.conf" >/dev/null || { setsid nginx -c "$run/nginx.conf" >/dev/null 2>&1 & }
until curl -sf -o /dev/null http://127.0.0.1:8080/addfile.aspx; do sleep 1; done
echo "The site is up: http://127.0.0.1:8080/addfile.aspx"
