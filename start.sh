#!/bin/bash
# Installs what is missing, starts MariaDB with the schema loaded, builds, and serves src/ at
# http://127.0.0.1:8080/Inventory/ (fastcgi-mono-server4 behind nginx). Safe to run again.
# "./start.sh test" then runs the tests.
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run
export PRINT_SPOOL=${PRINT_SPOOL:-$ROOT/spool}
mkdir -p "$RUN/nginx-tmp" "$PRINT_SPOOL"

PACKAGES="mono-devel mono-fastcgi-server4 nginx-light mariadb-server curl"
if ! dpkg -s $PACKAGES >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $PACKAGES >/dev/null
fi

SQL="mariadb -S $RUN/mysql.sock -u root"
if ! $SQL -e "SELECT 1" >/dev/null 2>&1; then
  [ -d "$RUN/mysql/mysql" ] || mariadb-install-db --user=root --datadir="$RUN/mysql" >/dev/null
  mariadbd --user=root --datadir="$RUN/mysql" --socket="$RUN/mysql.sock" --port=3307 --bind-address=127.0.0.1 >"$RUN/mariadb.log" 2>&1 </dev/null &
  for i in $(seq 60); do $SQL -e "SELECT 1" >/dev/null 2>&1 && break; sleep 1; done
fi
$SQL -e "CREATE DATABASE IF NOT EXISTS pos CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'pos'@'127.0.0.1' IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO 'pos'@'127.0.0.1';"
$SQL pos < "$ROOT/src/App_Data/schema.sql"

dotnet build "$ROOT/src/App.vbproj" -nologo -v q

for p in fastcgi nginx; do
  PID=$(cat "$RUN/$p.pid" 2>/dev/null || true)
  if [ -n "$PID" ] && kill "$PID" 2>/dev/null; then while kill -0 "$PID" 2>/dev/null; do sleep 0.2; done; fi
done
MONO_IOMAP=all fastcgi-mono-server4 /applications=/Inventory:"$ROOT/src" /socket=tcp:127.0.0.1:9001 >"$RUN/fastcgi.log" 2>&1 </dev/null &
echo $! > "$RUN/fastcgi.pid"
cat > "$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/nginx-tmp; fastcgi_temp_path $RUN/nginx-tmp; proxy_temp_path $RUN/nginx-tmp;
  uwsgi_temp_path $RUN/nginx-tmp; scgi_temp_path $RUN/nginx-tmp;
  server {
    listen 127.0.0.1:8080;
    root $ROOT/src;
    location / {
      fastcgi_pass 127.0.0.1:9001;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
nginx -c "$RUN/nginx.conf" >"$RUN/nginx.log" 2>&1 &
URL=http://127.0.0.1:8080/Inventory/Inventory/Report/AutoPrintBatchRequest.aspx
for i in $(seq 60); do curl -fs -o /dev/null "$URL" && break; sleep 2; done
curl -fs -o /dev/null "$URL"
echo "Serving $URL?InvenID=N"

if [ "$1" = test ]; then dotnet test "$ROOT/tests/Tests.vbproj" -nologo; fi
