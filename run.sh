#!/usr/bin/env bash
# The project's commands.
#   bash run.sh start   builds, starts the SQL Server stand-in, fastcgi-mono-server4 and nginx on loopback,
#                       prints the example page's address and serves until Ctrl-C
#   bash run.sh test    the same on a fresh database, then runs the tests and stops what it started
# Ports are settings: SQL_PORT, FCGI_PORT, WEB_PORT.
set -euo pipefail
cd "$(dirname "$0")"
SQL_PORT=${SQL_PORT:-14330}
FCGI_PORT=${FCGI_PORT:-9000}
WEB_PORT=${WEB_PORT:-8080}
RUN="$PWD/.run"
SITE="$RUN/site"
export MONO_IOMAP=all

build() {
    dotnet build ActMixPay.slnx -nologo -v q -clp:ErrorsOnly
    mkdir -p "$SITE/bin"
    cp example/bin/Debug/net48/*.dll "$SITE/bin/"
    cp example/Default.aspx src/*.ascx "$SITE/"
    sed "s/127.0.0.1,14330/127.0.0.1,$SQL_PORT/" example/web.config > "$SITE/web.config"
}

wait_port() {
    for _ in $(seq 1 120); do
        (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0
        sleep 0.5
    done
    echo "nothing listens on port $1" >&2
    return 1
}

serve() {
    mkdir -p "$RUN/tmp"
    dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$SQL_PORT" "$RUN/act.db" DB/schema.sql > "$RUN/sqlserver.log" 2>&1 &
    wait_port "$SQL_PORT"
    fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:"$FCGI_PORT" > "$RUN/fastcgi.log" 2>&1 &
    cat > "$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/tmp/body;
    fastcgi_temp_path $RUN/tmp/fastcgi;
    proxy_temp_path $RUN/tmp/proxy;
    uwsgi_temp_path $RUN/tmp/uwsgi;
    scgi_temp_path $RUN/tmp/scgi;
    server {
        listen 127.0.0.1:$WEB_PORT;
        root $SITE;
        index Default.aspx;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_index Default.aspx;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF
    nginx -c "$RUN/nginx.conf" &
    wait_port "$FCGI_PORT"
    wait_port "$WEB_PORT"
}

stop() {
    kill $(jobs -p) 2>/dev/null || true
    wait 2>/dev/null || true
}

case "${1:-}" in
    start)
        trap stop EXIT
        build
        serve
        echo "The example page: http://127.0.0.1:$WEB_PORT/Default.aspx?acmYear=115&acmNo=1&acmNo1=0&mod=2&EnableMarkDate=1"
        wait
        ;;
    test)
        trap stop EXIT
        build
        rm -f "$RUN"/act.db*
        serve
        WEB_URL="http://127.0.0.1:$WEB_PORT" DB_FILE="$RUN/act.db" dotnet test tests/Tests.vbproj -nologo --no-build
        ;;
    *)
        echo "usage: bash run.sh start|test" >&2
        exit 2
        ;;
esac
