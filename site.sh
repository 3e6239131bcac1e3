#!/usr/bin/env bash
# bash site.sh start: installs what is missing, builds, creates the database and serves the page on 127.0.0.1.
# bash site.sh test: the same on the tests' own data, then runs the tests and stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD/src
run=/tmp/pos-report
port=${PORT:-8080}
packages="mariadb-server mono-fastcgi-server4 mono-mcs nginx"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi
dotnet build src/App.vbproj
service mariadb start
mysql < db/schema.sql
[ "${1:-}" = test ] && mysql posbackoffice < tests/data.sql

mkdir -p $run
cat > $run/nginx.conf <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  server {
    listen 127.0.0.1:$port;
    root $root;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
stop() { nginx -c $run/nginx.conf -s stop 2>/dev/null || true; pkill -f fastcgi-mono-server4 || true; }
stop
fastcgi-mono-server4 /applications=/:$root /socket=tcp:127.0.0.1:9000 > $run/fastcgi.log 2>&1 &
nginx -c $run/nginx.conf
url=http://127.0.0.1:$port/Reports/report_SaleByProductQtyMonthYear.aspx
for i in $(seq 60); do curl -sf -o /dev/null $url && break; sleep 2; done
if [ "${1:-}" = test ]; then
  trap 'stop; service mariadb stop' EXIT
  REPORT_URL=$url dotnet test tests/Tests.vbproj
else
  echo "The report page: $url"
fi
