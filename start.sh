#!/bin/bash
# Builds the site and starts it on http://127.0.0.1:8088 (nginx -> fastcgi-mono-server4 on 9088),
# with the GLS stand-in on 8089. "start.sh stop" stops what it started; "start.sh test" lays a
# fresh database, starts, runs the tests and stops.
set -e
cd "$(dirname "$0")"
mkdir -p run
export MONO_IOMAP=all
stop() {
    for f in run/*.pid; do [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null || true; rm -f "$f"; done
}
if [ "$1" = stop ]; then stop; exit 0; fi
stop
if [ "$1" = test ]; then project=tests/mivoTo.Tests.vbproj; else project=src/mivoTo.vbproj; fi
dotnet build $project -c Release -nologo -v q
dotnet build stubs/GlsStub.vbproj -c Release -nologo -v q
if [ "$1" = test ]; then rm -f src/App_Data/mivoTo.db; fi
[ -f src/App_Data/mivoTo.db ] || sqlite3 src/App_Data/mivoTo.db < src/App_Data/schema.sql
mono stubs/bin/GlsStub.exe http://127.0.0.1:8089/ > run/gls.log 2>&1 & echo $! > run/gls.pid
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9088 > run/fastcgi.log 2>&1 & echo $! > run/fastcgi.pid
nginx -p "$PWD/" -c conf/nginx.conf -e run/nginx-error.log
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8088/api/status && break; sleep 1; done
echo "site: http://127.0.0.1:8088/api/"
if [ "$1" = test ]; then
    trap stop EXIT
    dotnet test tests/mivoTo.Tests.vbproj -c Release --no-build
fi
