#!/usr/bin/env bash
# Builds the site and starts what it needs on this machine: MariaDB, the SQL Server stand-in (stubs/tds,
# schema loaded), the SMTP stand-in (Python's smtpd, recording mail in .run/mail.log),
# fastcgi-mono-server4 and nginx on http://127.0.0.1:8080/.
#   ./site.sh start   serves until Ctrl-C
#   ./site.sh test    runs the tests (tests/) against it, then stops
set -euo pipefail
cd "$(dirname "$0")"
top=$PWD run=$PWD/.run
mkdir -p "$run"
export PATH=$top/stubs:$PATH

dotnet build src -nologo -v q
dotnet build stubs/tds -nologo -v q -o "$run/tds"

# the tests run on a database of their own, new each time
name=schedule
[ "${1:-}" = test ] && name=schedule_test
service mariadb start > /dev/null
mariadb -e "CREATE USER IF NOT EXISTS 'sched'@'localhost' IDENTIFIED BY 'sched'; GRANT ALL ON $name.* TO 'sched'@'localhost'; DROP DATABASE IF EXISTS schedule_test"

cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/cb; fastcgi_temp_path $run/fc; proxy_temp_path $run/px; uwsgi_temp_path $run/uw; scgi_temp_path $run/sc;
  server {
    listen 127.0.0.1:8080;
    root $top/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF

trap 'nginx -c "$run/nginx.conf" -s stop 2> /dev/null; kill $(jobs -p) 2> /dev/null' EXIT
db="Server=localhost;User ID=sched;Password=sched;Database=$name"
dotnet "$run/tds/TdsStandin.dll" 1433 "$db" src/schema.sql > "$run/tds.log" 2>&1 &
python3 -u -m smtpd -n -c DebuggingServer 127.0.0.1:2525 > "$run/mail.log" 2>&1 &
fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1 &
nginx -c "$run/nginx.conf"
# the first request compiles the pages
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/login.aspx && break; sleep 2; done

case "${1:-start}" in
  test) SITE=http://127.0.0.1:8080/ DB=$db MAIL_LOG=$run/mail.log dotnet test tests -nologo ;;
  *) echo "Open http://127.0.0.1:8080/ (Ctrl-C stops)"; wait ;;
esac
