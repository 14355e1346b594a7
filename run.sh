#!/usr/bin/env bash
# run.sh start | test | stop -- see README. Everything listens on 127.0.0.1 only; state lives in .run/.
set -euo pipefail
cd "$(dirname "$0")"
RUN=$PWD/.run SITE=$PWD/src
HTTP=8080 FCGI=9000 DB=3307 FTP=2121
PAGE="http://127.0.0.1:$HTTP/EMR/ImageDraw.aspx?MenuName=Graphical%20Assessment&DoCode=D1&PT_NO=P1&VisitNo=V1"

install() {
  local need="" p
  for p in mono-fastcgi-server4 nginx-light mariadb-server python3-pyftpdlib libgdiplus; do
    dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
  done
  if [ -n "$need" ]; then apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null; fi
  [ -d node_modules/jquery-ui-dist ] || npm install --silent --no-audit --no-fund
}

build() {
  dotnet build src/App.vbproj -nologo -v q
  dotnet build stubs/Stubs.vbproj -nologo -v q
  mkdir -p src/jqueryui/js src/jqueryui/css
  cp node_modules/jquery/dist/jquery.min.js node_modules/jquery-ui-dist/jquery-ui.min.js stubs/wPaint.min.js stubs/wColorPicker.min.js src/jqueryui/js/
  cp -r node_modules/jquery-ui-themes/themes/cupertino src/jqueryui/css/
  cp node_modules/jquery-ui-themes/themes/cupertino/jquery-ui.min.css src/jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css
  cp node_modules/jquery-datetimepicker/build/jquery.datetimepicker.min.css src/CSS/jquery.datetimepicker.css
  cp stubs/wPaint.min.css stubs/wColorPicker.min.css src/CSS/
}

bg() { # bg NAME COMMAND...: runs a service in the background, its pid in .run/NAME.pid
  local name=$1; shift
  setsid "$@" >"$RUN/$name.log" 2>&1 < /dev/null & echo $! > "$RUN/$name.pid"
}

wait_for() { # wait_for WHAT COMMAND...
  local what=$1 i; shift
  for i in $(seq 120); do "$@" >/dev/null 2>&1 && return 0; sleep 1; done
  echo "run.sh: $what did not come up; see $RUN/*.log" >&2; exit 1
}

start() {
  install; build; mkdir -p "$RUN/ftp" "$RUN/nginx"
  if [ ! -d "$RUN/db" ]; then
    mariadb-install-db --no-defaults --datadir="$RUN/db" --auth-root-authentication-method=normal >/dev/null
    local fresh=1
  fi
  bg mariadb mariadbd --no-defaults --datadir="$RUN/db" --socket="$RUN/db.sock" --port=$DB --bind-address=127.0.0.1 --user=root
  wait_for MariaDB mariadb-admin --no-defaults --socket="$RUN/db.sock" -uroot ping
  if [ -n "${fresh:-}" ]; then
    { echo "CREATE DATABASE emr; USE emr;"; cat db/schema.sql db/seed.sql
      echo "CREATE USER 'emr'@'localhost' IDENTIFIED BY 'emr'; CREATE USER 'emr'@'127.0.0.1' IDENTIFIED BY 'emr';"
      echo "GRANT ALL ON emr.* TO 'emr'@'localhost'; GRANT ALL ON emr.* TO 'emr'@'127.0.0.1';"
    } | mariadb --no-defaults --socket="$RUN/db.sock" -uroot
  fi
  cp -rn db/images/. "$RUN/ftp/"
  bg ftp /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p $FTP -w -d "$RUN/ftp" -u emrftp -P emrftp
  bg mono fastcgi-mono-server4 /applications=/:"$SITE"/ /socket=tcp:127.0.0.1:$FCGI
  cat > "$RUN/nginx.conf" <<CONF
user root;
pid $RUN/nginx.pid;
error_log $RUN/nginx/error.log;
events {}
http {
  include /etc/nginx/mime.types;
  access_log off;
  client_body_temp_path $RUN/nginx; fastcgi_temp_path $RUN/nginx; proxy_temp_path $RUN/nginx; uwsgi_temp_path $RUN/nginx; scgi_temp_path $RUN/nginx;
  client_max_body_size 50m;
  server {
    listen 127.0.0.1:$HTTP;
    root $SITE;
    location / { return 404; }
    location ~ \.(aspx|axd) {
      fastcgi_pass 127.0.0.1:$FCGI; include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
    location ~ ^/(jqueryui|css|CSS|Img)/ { }
    location ^~ /ImageStore/ { alias $RUN/ftp/; }
  }
}
CONF
  nginx -c "$RUN/nginx.conf" -g 'daemon on;' 2>/dev/null
  wait_for "the page" curl -sf -o /dev/null "http://127.0.0.1:$HTTP/Login.aspx"
  echo "Graphical Assessment: $PAGE"
}

stop() {
  local f
  for f in "$RUN"/*.pid; do
    if [ -f "$f" ]; then kill "$(cat "$f")" 2>/dev/null || true; rm -f "$f"; fi
  done
}

case "${1:-start}" in
  start) stop; start ;;
  stop) stop ;;
  test) stop; rm -rf "$RUN"; trap stop EXIT; start
        dotnet test tests/ImageDraw.Tests.vbproj -nologo ;;
  *) echo "usage: bash run.sh [start|test|stop]" >&2; exit 2 ;;
esac
