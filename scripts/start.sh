#!/usr/bin/env bash
# Builds BeldeTix and starts MariaDB, fastcgi-mono-server4 and nginx, all on 127.0.0.1, with their files in run/.
# A service already started by this script (its PID in run/ still alive) is left running.
set -euo pipefail

ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
RUN="$ROOT/run"
SRC="$ROOT/src"
LOGS="$RUN/logs"
SOCK="$RUN/mysqld.sock"
mkdir -p "$RUN" "$LOGS"

alive() { # alive NAME PATTERN: the PID in run/NAME.pid is running and its command line matches PATTERN
  local f="$RUN/$1.pid" pid
  [ -s "$f" ] || return 1
  pid="$(cat "$f")"
  [ -r "/proc/$pid/cmdline" ] && tr '\0' ' ' <"/proc/$pid/cmdline" | grep -q "$2"
}
port_free() { ! (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

bash "$ROOT/scripts/setup.sh"

echo "start: building src/BeldeTix.vbproj"
dotnet build "$SRC/BeldeTix.vbproj" -nologo -v q -clp:ErrorsOnly
mkdir -p "$SRC/Uploads"

# --- MariaDB ---------------------------------------------------------------------------------------------
SQL=(mariadb --no-defaults --socket="$SOCK" -uroot)
if ! alive mariadb mariadbd; then
  port_free 3306 || { echo "start: port 3306 is taken by another program" >&2; exit 1; }
  if [ ! -d "$RUN/mysql/mysql" ]; then
    echo "start: initialising the database folder run/mysql"
    rm -rf "$RUN/mysql"
    mariadb-install-db --defaults-file="$ROOT/scripts/mariadb.cnf" --user=root --datadir="$RUN/mysql" \
      --auth-root-authentication-method=socket >"$LOGS/mariadb-install.log" 2>&1 \
      || { cat "$LOGS/mariadb-install.log" >&2; exit 1; }
  fi
  echo "start: starting MariaDB on 127.0.0.1:3306"
  nohup mariadbd --defaults-file="$ROOT/scripts/mariadb.cnf" --user=root --datadir="$RUN/mysql" \
    --socket="$SOCK" --pid-file="$RUN/mariadb.pid" --log-error="$LOGS/mariadb.log" >/dev/null 2>&1 &
  echo $! >"$RUN/mariadb.pid"
fi
for i in $(seq 60); do
  mariadb-admin --no-defaults --socket="$SOCK" -uroot ping >/dev/null 2>&1 && break
  sleep 1
  alive mariadb mariadbd || { echo "start: MariaDB stopped; see run/logs/mariadb.log" >&2; tail -20 "$LOGS/mariadb.log" >&2; exit 1; }
done
mariadb-admin --no-defaults --socket="$SOCK" -uroot ping >/dev/null

# the app's user, as src/web.config names it
setting() { sed -n "s/.*key=\"$1\"[^>]*value=\"\([^\"]*\)\".*/\1/p" "$SRC/web.config" 2>/dev/null | head -1; }
DBUSER="$(setting MySQLUser)"; DBUSER="${DBUSER:-beldetix}"
DBPASS="$(setting MySQLPassword)"; DBPASS="${DBPASS:-beldetix}"
for host in 127.0.0.1 localhost; do
  "${SQL[@]}" -e "CREATE USER IF NOT EXISTS '$DBUSER'@'$host' IDENTIFIED BY '$DBPASS';
    ALTER USER '$DBUSER'@'$host' IDENTIFIED BY '$DBPASS';
    GRANT ALL PRIVILEGES ON *.* TO '$DBUSER'@'$host';"
done

# the databases, from db/, when they are absent
if [ -z "$("${SQL[@]}" -N -e "SELECT 1 FROM information_schema.schemata WHERE lower(schema_name)='qcommon'")" ]; then
  for f in schema routines seed menu; do
    [ -f "$ROOT/db/$f.sql" ] || continue
    echo "start: loading db/$f.sql"
    if ! "${SQL[@]}" <"$ROOT/db/$f.sql"; then
      echo "start: db/$f.sql failed to load; its databases are dropped so that the next start loads db/ again" >&2
      for d in $("${SQL[@]}" -N -e "SELECT schema_name FROM information_schema.schemata WHERE schema_name NOT IN
                  ('mysql','information_schema','performance_schema','sys','test')"); do
        "${SQL[@]}" -e "DROP DATABASE \`$d\`"
      done
      exit 1
    fi
  done
fi

# --- fastcgi-mono-server4 ----------------------------------------------------------------------------------
if ! alive fastcgi fastcgi-mono-server4; then
  port_free 9000 || { echo "start: port 9000 is taken by another program" >&2; exit 1; }
  echo "start: starting fastcgi-mono-server4 on 127.0.0.1:9000"
  MONO_IOMAP=all MONO_ENV_OPTIONS=--debug nohup fastcgi-mono-server4 /applications=/QPortal:"$SRC" \
    /socket=tcp:127.0.0.1:9000 >"$LOGS/fastcgi.log" 2>&1 &
  echo $! >"$RUN/fastcgi.pid"
fi

# --- nginx -------------------------------------------------------------------------------------------------
if ! alive nginx nginx; then
  port_free 8080 || { echo "start: port 8080 is taken by another program" >&2; exit 1; }
  mkdir -p "$RUN/nginx"
  cat >"$RUN/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $RUN/nginx.pid;
error_log $LOGS/nginx-error.log;
events { worker_connections 256; }
http {
  include /etc/nginx/mime.types;
  default_type application/octet-stream;
  access_log $LOGS/nginx-access.log;
  client_max_body_size 50m;
  client_body_temp_path $RUN/nginx/body;
  fastcgi_temp_path $RUN/nginx/fastcgi;
  proxy_temp_path $RUN/nginx/proxy;
  uwsgi_temp_path $RUN/nginx/uwsgi;
  scgi_temp_path $RUN/nginx/scgi;
  fastcgi_read_timeout 600s;
  map \$sent_http_content_type \$upload_sandbox { ~*(html|xml|svg) sandbox; }
  server {
    listen 127.0.0.1:8080;
    location = /QPortal { return 301 /QPortal/; }
    location = /QPortal/ { return 302 /QPortal/LoginForm.aspx; }
    location /QPortal/ {
      alias $SRC/;
      index LoginForm.aspx Default.aspx;
      fastcgi_pass 127.0.0.1:9000;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$request_filename;
    }
    # the attachments the pages upload: files served as they are, never run as pages, and a page among
    # them opens sandboxed, without its script
    location /QPortal/Uploads/ {
      alias $SRC/Uploads/;
      add_header X-Content-Type-Options nosniff;
      add_header Content-Security-Policy \$upload_sandbox;
    }
  }
}
CONF
  echo "start: starting nginx on 127.0.0.1:8080"
  nginx -e "$LOGS/nginx-error.log" -p "$RUN/nginx" -c "$RUN/nginx.conf"
fi

# --- wait for the login page (Mono compiles the site on the first request) ----------------------------------
URL="http://127.0.0.1:8080/QPortal/LoginForm.aspx"
echo "start: waiting for $URL"
deadline=$((SECONDS + 600))
while :; do
  code="$(curl -s -o "$RUN/login.html" -w '%{http_code}' --max-time 300 "$URL" || true)"
  case "$code" in
    200) break ;;
    000|502|503|504) ;;   # not listening yet, or the application is (re)starting
    *) echo "start: the login page answers $code; see run/login.html and run/logs/" >&2; exit 1 ;;
  esac
  alive fastcgi fastcgi-mono-server4 || { echo "start: fastcgi-mono-server4 stopped; see run/logs/fastcgi.log" >&2; tail -20 "$LOGS/fastcgi.log" >&2; exit 1; }
  [ "$SECONDS" -lt "$deadline" ] || { echo "start: no answer from the login page in 10 minutes; see run/logs/" >&2; exit 1; }
  sleep 2
done
PW="$(sed -n "s/.*aes_encrypt('\([A-Za-z0-9\$]*\)', *'YOUR_ENCRYPTION_KEY').*/\1/p" "$ROOT/db/seed.sql" 2>/dev/null | head -1)"
echo "BeldeTix runs at $URL"
echo "Log in as: manager / ${PW:-manager}"
