#!/bin/bash
# ./run.sh start: builds the site and serves it on http://127.0.0.1:8080/ until Ctrl+C.
# ./run.sh test: builds it, makes a fresh database, serves it, runs the tests, stops it.
set -e
cd "$(dirname "$0")"
root=$PWD
(cd src && npm ci --no-audit --no-fund --loglevel=error && dotnet build App.vbproj -nologo -v q)
export PATH="$root/stubs:$PATH" MONO_IOMAP=all
mkdir -p host/tmp
stop() { nginx -p "$root/host/" -c nginx.conf -s stop 2>/dev/null || true; kill $mono 2>/dev/null || true; }
trap stop EXIT
fastcgi-mono-server4 /applications=/:"$root/src/" /socket=tcp:127.0.0.1:9001 &
mono=$!
nginx -p "$root/host/" -c nginx.conf
if [ "$1" = test ]; then
    rm -f src/App_Data/emr.db
    for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/stubs/Login.aspx && break; sleep 1; done
    dotnet test tests/Tests.vbproj
else
    echo "Serving http://127.0.0.1:8080/ (Ctrl+C stops)"
    wait $mono
fi
