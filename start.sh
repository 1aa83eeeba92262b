#!/usr/bin/env bash
# Installs what is missing, builds the page, starts PostgreSQL (role, database and schema),
# fastcgi-mono-server4 and nginx, and prints the page's address. Run again to restart.
# Settings: PORT (nginx, default 8080), FCGI_PORT (default 9000).
set -euo pipefail
cd "$(dirname "$0")"
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
ROOT=$(pwd)
RUN=$ROOT/.run
mkdir -p "$RUN"

missing=()
command -v mono >/dev/null || missing+=(mono-complete)
command -v fastcgi-mono-server4 >/dev/null || missing+=(mono-fastcgi-server4)
command -v nginx >/dev/null || missing+=(nginx-light)
command -v llvm-rc >/dev/null || missing+=(llvm)
[ -x /usr/lib/postgresql/15/bin/postgres ] || missing+=(postgresql)
if [ ${#missing[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
fi

dotnet build src/App.vbproj -nologo -v q -clp:ErrorsOnly

pg_ctlcluster 15 main status >/dev/null 2>&1 || pg_ctlcluster 15 main start
as_postgres() { su postgres -c "psql -v ON_ERROR_STOP=1 -qtAc \"$1\""; }
[ "$(as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'labresult'")" = 1 ] ||
    as_postgres "CREATE ROLE labresult LOGIN PASSWORD 'labresult'"
[ "$(as_postgres "SELECT 1 FROM pg_database WHERE datname = 'labresult'")" = 1 ] ||
    as_postgres "CREATE DATABASE labresult OWNER labresult"
PGPASSWORD=labresult PGOPTIONS="-c client_min_messages=warning" psql -h 127.0.0.1 -U labresult -d labresult -q -v ON_ERROR_STOP=1 -f db/schema.sql

[ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
[ -f "$RUN/fastcgi.pid" ] && kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null || true
sleep 1

MONO_IOMAP=all setsid nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:"$FCGI_PORT" \
    >"$RUN/fastcgi.log" 2>&1 </dev/null &
echo $! >"$RUN/fastcgi.pid"

cat >"$RUN/nginx.conf" <<CONF
worker_processes 1;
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
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF
nginx -c "$RUN/nginx.conf"

page="http://127.0.0.1:$PORT/LabResult/ResultEditLogView.aspx"
for _ in $(seq 60); do
    curl -sf -o /dev/null "$page?ResultType=A" && break
    sleep 1
done
echo "The result edit log page: $page?ResultType=N&BmcSlno=...&BmcCnt=...&TestPdCode=...&MainPdCode=...&EditDate=..."
