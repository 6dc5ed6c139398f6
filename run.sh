#!/usr/bin/env bash
# ./run.sh start  builds the site and serves it on 127.0.0.1:$PORT (8080) until Ctrl+C.
# ./run.sh test   does the same on a fresh database, runs the tests and stops what it started.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
MODE=${1:-start}
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9080}
DB_PORT=5433 # as src/Web.config names it
PGBIN=/usr/lib/postgresql/15/bin
cd "$ROOT"

missing=()
for package in mono-runtime libmono-system-web4.0-cil libmono-system-web-extensions4.0-cil mono-fastcgi-server4 nginx-light postgresql; do
    dpkg -s "$package" >/dev/null 2>&1 || missing+=("$package")
done
if [ ${#missing[@]} -gt 0 ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends "${missing[@]}"
fi

npm ci --no-audit --no-fund
mkdir -p src/js
cp node_modules/jquery/dist/jquery.min.js src/js/jquery-latest.pack.js
dotnet build src/App.vbproj -nologo -v q
cp stubs/Login.aspx src/Login.aspx

RUN=$(mktemp -d)
if [ "$MODE" = test ]; then PGDATA_DIR=$RUN/pgdata; else PGDATA_DIR=${PGDATA_DIR:-/var/tmp/theatre-pgdata}; fi
pids=()
stop() {
    [ ${#pids[@]} -gt 0 ] && kill "${pids[@]}" 2>/dev/null
    runuser -u postgres -- "$PGBIN/pg_ctl" -D "$PGDATA_DIR" -m fast stop >/dev/null || true
}
trap stop EXIT

# PostgreSQL, standing in for Oracle
fresh=
if [ ! -s "$PGDATA_DIR/PG_VERSION" ]; then
    mkdir -p "$PGDATA_DIR"
    chown postgres "$RUN" "$PGDATA_DIR"
    runuser -u postgres -- "$PGBIN/initdb" -D "$PGDATA_DIR" -A trust -U postgres >/dev/null
    fresh=1
fi
runuser -u postgres -- "$PGBIN/pg_ctl" -D "$PGDATA_DIR" -o "-h 127.0.0.1 -p $DB_PORT -k $PGDATA_DIR" -l "$PGDATA_DIR/server.log" -w start >/dev/null
if [ -n "$fresh" ]; then
    psql -q -h 127.0.0.1 -p $DB_PORT -U postgres -c "CREATE ROLE theatre LOGIN" -c "CREATE DATABASE theatre OWNER theatre"
    psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $DB_PORT -U theatre -d theatre -f db/schema.sql -f db/sample.sql
fi

# Mono's ASP.NET behind nginx, with the vbnc stand-in first on PATH
PATH="$ROOT/stubs:$PATH" fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI_PORT >"$RUN/fastcgi.log" 2>&1 &
pids+=($!)
cat >"$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$PORT;
        root $ROOT/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF
nginx -p "$RUN" -c "$RUN/nginx.conf" &
pids+=($!)
for _ in $(seq 120); do
    curl -fs -o /dev/null "http://127.0.0.1:$PORT/Login.aspx" && break
    sleep 1
done

export SITE_URL=http://127.0.0.1:$PORT
if [ "$MODE" = test ]; then
    DB_CONNECTION="Host=127.0.0.1;Port=$DB_PORT;Database=theatre;Username=theatre" dotnet test tests/App.Tests
else
    echo "Sign in: $SITE_URL/Login.aspx"
    echo "Page:    $SITE_URL/Theatre/THDirSurgeryEntryPatientSelect.aspx"
    echo "Logs:    $RUN (Ctrl+C stops)"
    wait
fi
