#!/usr/bin/env bash
# Builds and serves the site through Mono's ASP.NET (fastcgi-mono-server4) behind nginx, with MariaDB on 127.0.0.1.
#   ./start.sh            start a server (a Primary by default) and return; ./start.sh stop stops it again
#   ./start.sh test       start a Primary and a Fallback, run the tests, stop them
#   ./start.sh deps       install what is missing and start MariaDB and the local SMTP server
#   ./start.sh lay        only lay the data files into DATA_DIR
# Settings (environment): ROLE (primary|fallback), PORT, VPATH, DATA_DIR, DB_NAME, FCGI_PORT.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
ROLE=${ROLE:-primary}
if [ "$ROLE" = fallback ]; then DEF_PORT=8081; DEF_DB=autoprov_fallback; DEF_FCGI=9001; else DEF_PORT=80; DEF_DB=autoprov; DEF_FCGI=9000; fi
PORT=${PORT:-$DEF_PORT}
VPATH=${VPATH:-/Autoprov2016}
DATA_DIR=${DATA_DIR:-$ROOT/data/$ROLE}
DB_NAME=${DB_NAME:-$DEF_DB}
FCGI_PORT=${FCGI_PORT:-$DEF_FCGI}
APPDATA='C:\NinjaAutoprovAppData\'

install_deps() {
  local need=()
  command -v mono >/dev/null || need+=(mono-complete)
  command -v fastcgi-mono-server4 >/dev/null || need+=(mono-fastcgi-server4)
  command -v nginx >/dev/null || need+=(nginx-light)
  command -v mariadbd >/dev/null || need+=(mariadb-server)
  /usr/bin/python3 -c 'import aiosmtpd' 2>/dev/null || need+=(python3-aiosmtpd)
  if [ ${#need[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
  fi
}

start_db() {
  if ! mysqladmin ping --silent 2>/dev/null; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    (mysqld_safe --bind-address=127.0.0.1 >/dev/null 2>&1 &)
    for _ in $(seq 60); do mysqladmin ping --silent 2>/dev/null && break; sleep 1; done
  fi
  mysql -e "CREATE DATABASE IF NOT EXISTS \`$DB_NAME\`;
    CREATE USER IF NOT EXISTS 'autoprov'@'127.0.0.1' IDENTIFIED BY 'autoprov';
    CREATE USER IF NOT EXISTS 'autoprov'@'localhost' IDENTIFIED BY 'autoprov';
    GRANT ALL ON *.* TO 'autoprov'@'127.0.0.1'; GRANT ALL ON *.* TO 'autoprov'@'localhost';"
}

# Report mail goes to mail.mailhost.example:25 as the code names it; here that is a local SMTP server.
start_smtp() {
  grep -q 'mail.mailhost.example' /etc/hosts || echo '127.0.0.1 mail.mailhost.example' >> /etc/hosts
  pkill -f 'aiosmtpd -n -l 127.0.0.1:25' && sleep 1
  if ! (exec 3<>/dev/tcp/127.0.0.1/25) 2>/dev/null; then
    mkdir -p "$ROOT/data/mail"
    /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$ROOT/data/mail/Maildir" >/dev/null 2>&1 < /dev/null &
    for _ in $(seq 20); do (exec 3<>/dev/tcp/127.0.0.1/25) 2>/dev/null && break; sleep 0.5; done
  fi
}

build() { dotnet build "$ROOT/src/App.vbproj" -nologo -v q; }

# Lays the data files under the names the code opens (see README: data files).
lay_data() {
  mkdir -p "$DATA_DIR/$APPDATA"
  cp "$ROOT/web/App_Data/base_params.xml" "$DATA_DIR/$APPDATA/base_params.xml"
  # Mono's DataSet.ReadXml and XmlDocument.Load take "C:\NinjaAutoprovAppData\/name" for a URI and open the name
  # "C:\NinjaAutoprovAppData\\name" in the working directory: that name links to the file in the folder.
  for f in base_params.xml system.config; do ln -sfn "$APPDATA/$f" "$DATA_DIR/$APPDATA\\$f"; done
  sed "s#<DbName>.*</DbName>#<DbName>$DB_NAME</DbName>#" "$ROOT/web/App_Data/config.$ROLE.xml" > "$DATA_DIR/${APPDATA}config.xml"
  cp "$ROOT/web/App_Data/server_license.$ROLE.xml" "$DATA_DIR/${APPDATA}server_license.xml"
}

start_site() {
  lay_data
  cat > "$DATA_DIR/nginx.conf" <<EOF
pid $DATA_DIR/nginx.pid;
error_log $DATA_DIR/nginx_error.log;
events {}
http {
  access_log off;
  client_body_temp_path $DATA_DIR/nginx_tmp;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/web;
    location $VPATH/ {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
EOF
  (cd "$DATA_DIR" && exec fastcgi-mono-server4 /socket=tcp:127.0.0.1:$FCGI_PORT /applications=$VPATH:$ROOT/web) \
      > "$DATA_DIR/fastcgi.log" 2>&1 < /dev/null &
  echo $! > "$DATA_DIR/fastcgi.pid"
  nginx -c "$DATA_DIR/nginx.conf"
  for _ in $(seq 120); do
    [ "$(curl -s -m 60 -o /dev/null -w '%{http_code}' "http://127.0.0.1:$PORT$VPATH/services.aspx")" = 404 ] && break; sleep 1
  done
  echo "$ROLE serves http://127.0.0.1:$PORT$VPATH/ (data in $DATA_DIR)"
}

stop_site() {
  [ -f "$DATA_DIR/nginx.pid" ] && nginx -c "$DATA_DIR/nginx.conf" -s stop 2>/dev/null || true
  if [ -f "$DATA_DIR/fastcgi.pid" ]; then
    local pid; pid=$(cat "$DATA_DIR/fastcgi.pid")
    kill "$pid" 2>/dev/null || true
    for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
    rm -f "$DATA_DIR/fastcgi.pid"
  fi
}

case "${1:-start}" in
  deps) install_deps; start_db; start_smtp ;;
  stop) stop_site ;;
  lay) lay_data ;;
  start) install_deps; start_db; start_smtp; build; stop_site; start_site ;;
  test)
    install_deps; start_db; start_smtp; build
    ROLE=fallback "$0" stop; "$0" stop
    ROLE=fallback "$0" serve; "$0" serve
    trap 'ROLE=fallback "$0" stop; "$0" stop' EXIT
    dotnet test "$ROOT/tests/Tests.vbproj" -nologo ;;
  serve) start_db; stop_site; start_site ;;
esac
