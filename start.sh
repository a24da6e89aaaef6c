#!/usr/bin/env bash
# Installs what is missing, builds, and starts the mandatory-fields screen: MariaDB (Oracle mode),
# fastcgi-mono-server4 and nginx, all on 127.0.0.1. Run it again to rebuild and restart the page.
# DB_PORT must match the connection string in src/web.config.
set -e
cd "$(dirname "$0")"
DB_PORT=3307 FCGI_PORT=9000 WEB_PORT=8080
data=$PWD/.data
missing=$(for p in mono-fastcgi-server4 nginx-light mariadb-server curl; do dpkg -s $p >/dev/null 2>&1 || echo $p; done)
if [ -n "$missing" ]; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q --no-install-recommends $missing
fi
dotnet build src/App.vbproj -nologo -v q

mkdir -p "$data"
if [ ! -d "$data/db" ]; then
  mariadb-install-db --user=root --datadir="$data/db" --auth-root-authentication-method=socket &>/dev/null
fi
db="mariadb --socket=$data/db.sock -u root"
if ! $db -e 'SELECT 1' >/dev/null 2>&1; then
  setsid mariadbd --user=root --datadir="$data/db" --socket="$data/db.sock" --pid-file="$data/db.pid" \
    --bind-address=127.0.0.1 --port=$DB_PORT --sql-mode=ORACLE --log-error="$data/db.err" </dev/null &>/dev/null &
  until $db -e 'SELECT 1' >/dev/null 2>&1; do kill -0 $! || exit 1; sleep 1; done
fi
$db -e "CREATE DATABASE IF NOT EXISTS store; CREATE USER IF NOT EXISTS store@'127.0.0.1' IDENTIFIED BY 'store';
        GRANT ALL ON store.* TO store@'127.0.0.1'"
$db store < src/App_Data/MANDATORYFIELDS.sql

for pid in "$data/fcgi.pid" "$data/nginx.pid"; do
  [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null && sleep 1 || true
done
PATH=$PWD/stubs:$PATH setsid fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:$FCGI_PORT \
  </dev/null &>"$data/fcgi.log" &
echo $! > "$data/fcgi.pid"
cat > "$data/nginx.conf" <<CONF
pid $data/nginx.pid;
error_log $data/nginx.err;
events {}
http {
  access_log off;
  client_body_temp_path $data/nginx-body;
  server {
    listen 127.0.0.1:$WEB_PORT;
    root $PWD/src;
    location / {
      include /etc/nginx/fastcgi.conf;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
nginx -c "$data/nginx.conf"

url=http://127.0.0.1:$WEB_PORT/Store_PSMandatoryFields.aspx?Module=STORE
for i in $(seq 120); do
  curl -sf -o /dev/null "$url" && { echo "The page is up: $url"; exit 0; }
  sleep 1
done
echo "The page did not answer; see $data/fcgi.log" >&2
exit 1
