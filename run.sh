#!/bin/bash
# ./run.sh start  starts PostgreSQL, creates the database, its role and its schema when missing,
#                 builds, and serves http://127.0.0.1:8080/shopaid/Ixtelin.aspx (nginx + fastcgi-mono-server4)
# ./run.sh test   starts as above, then builds and runs the xunit tests under Mono
# ./run.sh stop   stops the web host
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
RUN=/tmp/shopaid-run

stop() {
    [ -f $RUN/nginx.pid ] && kill "$(cat $RUN/nginx.pid)" 2>/dev/null || true
    [ -f $RUN/fastcgi.pid ] && kill "$(cat $RUN/fastcgi.pid)" 2>/dev/null || true
    rm -f $RUN/*.pid
}

start() {
    pg_ctlcluster 15 main start >/dev/null 2>&1 || true
    until pg_isready -q -h 127.0.0.1; do sleep 1; done
    su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = 'shopaid'\"" | grep -q 1 ||
        su postgres -c "psql -qc \"CREATE ROLE shopaid LOGIN PASSWORD 'shopaid'\""
    su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'shopaid'\"" | grep -q 1 ||
        su postgres -c "createdb -O shopaid shopaid"
    PGPASSWORD=shopaid PGOPTIONS='-c client_min_messages=warning' \
        psql -h 127.0.0.1 -U shopaid -d shopaid -v ON_ERROR_STOP=1 -q -f src/App_Data/Schema.sql
    dotnet build src/FennorenInvoiceTransaction.vbproj -nologo -v q -clp:ErrorsOnly
    stop
    mkdir -p $RUN
    cat > $RUN/nginx.conf <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $ROOT/src;
        location /shopaid/ {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
    nohup fastcgi-mono-server4 /applications=/shopaid:$ROOT/src/ /socket=tcp:127.0.0.1:9000 > $RUN/fastcgi.log 2>&1 &
    echo $! > $RUN/fastcgi.pid
    nginx -p $RUN -c $RUN/nginx.conf
    until curl -sf -o /dev/null http://127.0.0.1:8080/shopaid/Ixtelin.aspx; do sleep 1; done
    echo "Serving http://127.0.0.1:8080/shopaid/Ixtelin.aspx"
}

case "${1:-}" in
    start) start ;;
    stop) stop ;;
    test)
        start
        dotnet build tests/Tests.vbproj -nologo -v q -clp:ErrorsOnly
        PACKAGES=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
        mono "$PACKAGES/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/Tests.dll -parallel none
        ;;
    *) echo "usage: $0 start|test|stop" >&2; exit 2 ;;
esac
