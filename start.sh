#!/usr/bin/env bash
# Starts PostgreSQL (with the theatre role, database and schema), builds the site and serves it
# on http://127.0.0.1:8080 with fastcgi-mono-server4 behind nginx, until stopped.
# `bash start.sh test` also loads the tests' data, runs the tests and stops what it started.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN="$ROOT/.run"
mkdir -p "$RUN/tmp"
export PGPASSWORD=theatre
db() { psql -h 127.0.0.1 -U theatre -d theatre -v ON_ERROR_STOP=1 -q "$@"; }

PG_STARTED=""
if ! pg_isready -q -h 127.0.0.1; then
  read -r PG_VERSION PG_CLUSTER < <(pg_lsclusters -h | head -n 1 | awk '{print $1, $2}')
  pg_ctlcluster "$PG_VERSION" "$PG_CLUSTER" start
  PG_STARTED="$PG_VERSION $PG_CLUSTER"
fi
as_postgres() { runuser -u postgres -- psql -tAc "$1"; }
[ -n "$(as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'theatre'")" ] || as_postgres "CREATE ROLE theatre LOGIN PASSWORD 'theatre'"
[ -n "$(as_postgres "SELECT 1 FROM pg_database WHERE datname = 'theatre'")" ] || as_postgres "CREATE DATABASE theatre OWNER theatre"
db -f "$ROOT/src/schema.sql"

dotnet build "$ROOT/src/App.vbproj" -nologo -v q

stop() {
  kill $(jobs -p) 2>/dev/null || true
  wait || true
  if [ -n "$PG_STARTED" ]; then pg_ctlcluster $PG_STARTED stop; fi
}
trap stop EXIT
cat > "$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/tmp;
  fastcgi_temp_path $RUN/tmp;
  server {
    listen 127.0.0.1:8080;
    root $ROOT;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/:"$ROOT" /socket=tcp:127.0.0.1:9000 > "$RUN/fastcgi.log" 2>&1 &
nginx -e "$RUN/nginx-error.log" -c "$RUN/nginx.conf" &
for _ in $(seq 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/stubs/SignIn.aspx && break
  sleep 1
done

if [ "${1:-}" = test ]; then
  db -f "$ROOT/tests/data.sql"
  APP_ROOT="$ROOT" dotnet test "$ROOT/tests/Tests.vbproj" -nologo
else
  echo "Serving http://127.0.0.1:8080/src/THAjaxRequest.aspx (Ctrl+C stops it)"
  wait
fi
