#!/usr/bin/env bash
# Builds the site and the SQL Server stand-in, and starts them behind nginx on 127.0.0.1:8080.
#   ./run.sh start   build, then start the stand-in, fastcgi-mono-server4 and nginx
#   ./run.sh stop    stop them
#   ./run.sh test    build, start them on a new test database, run the tests, stop them
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
DB=src/App_Data/QuataVex.db

build() {
    dotnet build stubs/SqlServer -nologo -v q
    dotnet build tests -nologo -v q
}

start() {
    mkdir -p run
    mono stubs/SqlServer/bin/SqlServerStub.exe 14330 "$DB" src/App_Data/Schema.sql > run/sqlserver.log 2>&1 &
    echo $! > run/sqlserver.pid
    fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 &
    echo $! > run/fastcgi.pid
    nginx -p "$PWD/" -c conf/nginx.conf
    for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/Login.aspx && break; sleep 1; done
    echo "Site: http://127.0.0.1:8080/UpdatePayName.aspx"
}

stop() {
    nginx -p "$PWD/" -c conf/nginx.conf -s stop 2> /dev/null || true
    for f in run/sqlserver.pid run/fastcgi.pid; do [ -f $f ] && kill $(cat $f) 2> /dev/null || true; rm -f $f; done
    sleep 1
}

case "$1" in
    start) build; stop; start ;;
    stop) stop ;;
    test)
        build; stop
        DB=run/test.db; mkdir -p run; rm -f $DB
        start; trap stop EXIT
        dotnet test tests --no-build -nologo ;;
    *) echo "usage: $0 start|stop|test"; exit 2 ;;
esac
