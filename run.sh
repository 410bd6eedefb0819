#!/usr/bin/env bash
# Starts the KDS Setting page: installs what is missing (Debian), starts MariaDB, loads the schema, builds the
# page and hosts it in Mono's ASP.NET (fastcgi-mono-server4) behind nginx, then prints its URL.
#   ./run.sh        start the page
#   ./run.sh test   start it, then run the tests; exits non-zero when a test fails
set -e
cd "$(dirname "$0")"
ROOT=$PWD
PORT=${KDS_PORT:-8080}
FCGI_PORT=${KDS_FCGI_PORT:-9017}
RUN=$ROOT/.run
mkdir -p "$RUN"

need=""
command -v mysqld >/dev/null || need="$need mariadb-server"
command -v fastcgi-mono-server4 >/dev/null || need="$need mono-fastcgi-server4"
command -v mcs >/dev/null || need="$need mono-mcs"
command -v nginx >/dev/null || need="$need nginx-light"
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi

if ! mysqladmin ping >/dev/null 2>&1; then
  service mariadb start >/dev/null 2>&1 || (mysqld_safe >/dev/null 2>&1 &)
  for i in $(seq 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql -e "CREATE DATABASE IF NOT EXISTS kds; CREATE USER IF NOT EXISTS 'kds'@'127.0.0.1' IDENTIFIED BY 'kds';
          GRANT ALL ON kds.* TO 'kds'@'127.0.0.1';"
mysql kds < db/schema.sql

dotnet build src/App.vbproj -nologo -v q

# The tests also open a copy of the web root at /denied whose ForTestData is 0.
apps="/:$ROOT/src"
if [ "$1" = test ]; then
  rm -rf "$RUN/denied" && mkdir -p "$RUN/denied"
  cp -r src/bin src/settingKDS.aspx src/Language09.xml "$RUN/denied/"
  sed 's/key="ForTestData" value="1"/key="ForTestData" value="0"/' src/web.config > "$RUN/denied/web.config"
  apps="$apps,/denied:$RUN/denied"
fi

[ -f "$RUN/fcgi.pid" ] && kill "$(cat "$RUN/fcgi.pid")" 2>/dev/null || true
[ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
sleep 1
fastcgi-mono-server4 /applications="$apps" /socket=tcp:127.0.0.1:$FCGI_PORT > "$RUN/fcgi.log" 2>&1 &
echo $! > "$RUN/fcgi.pid"
cat > "$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/src;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
nginx -c "$RUN/nginx.conf"

URL=http://127.0.0.1:$PORT/settingKDS.aspx
# The first request compiles the page.
for i in $(seq 60); do curl -sf -o /dev/null "$URL" && break; sleep 2; done
echo "KDS Setting: $URL"

if [ "$1" = test ]; then
  KDS_URL=http://127.0.0.1:$PORT dotnet test tests/Tests.vbproj -nologo
fi
