#!/usr/bin/env bash
# ./run.sh start: installs what is missing, builds, starts MariaDB and the site on http://127.0.0.1:8080/ and leaves them running.
# ./run.sh test: the same, then runs the tests and stops them.
set -euo pipefail
cd "$(dirname "$0")"
R=$PWD D=$PWD/.run
which fastcgi-mono-server4 mcs nginx mariadbd >/dev/null && [ -f /usr/share/javascript/jquery-ui/jquery-ui.min.js ] || {
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel mono-fastcgi-server4 nginx-light mariadb-server libjs-jquery libjs-jquery-ui; }
stop() { pkill -f "$D/" || true; pkill -f "/applications=/:$R/src" || true; sleep 1; }
stop
mkdir -p "$D"
dotnet build src/App.vbproj

[ -d "$D/db" ] || mysql_install_db --user=root --datadir="$D/db" >"$D/db.log"
mariadbd --user=root --datadir="$D/db" --socket="$D/db.sock" --port=3307 --bind-address=127.0.0.1 >>"$D/db.log" 2>&1 &
for i in $(seq 30); do mariadb-admin --socket="$D/db.sock" ping >/dev/null 2>&1 && break; sleep 1; done
mariadb --socket="$D/db.sock" <db/hospital.sql

fastcgi-mono-server4 /applications=/:"$R/src" /socket=tcp:127.0.0.1:9001 >"$D/site.log" 2>&1 &
cat >"$D/nginx.conf" <<CONF
pid $D/nginx.pid;
error_log $D/nginx.log;
events {}
http {
    include /etc/nginx/mime.types;
    access_log off;
    server {
        listen 127.0.0.1:8080;
        location /javascript/ { alias /usr/share/javascript/; }
        location /stubs/ { root $R; }
        location / {
            root $R/src;
            fastcgi_pass 127.0.0.1:9001;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
nginx -c "$D/nginx.conf"
echo "Site: http://127.0.0.1:8080/TV_TVPrint.aspx  Kiosk screen stand-in: http://127.0.0.1:8080/stubs/kiosk.html"

if [ "${1:-}" = test ]; then
    trap stop EXIT
    dotnet test tests
fi
