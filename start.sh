#!/bin/bash
# Starts the site on http://127.0.0.1:8080/: the SQL Server stand-in (127.0.0.1:14330),
# fastcgi-mono-server4 (127.0.0.1:9000) and nginx. "bash start.sh stop" stops them.
# RUN_DIR (default /tmp/wapdir) holds the database, the logs and the process ids.
cd "$(dirname "$0")"
root=$(pwd)
run=${RUN_DIR:-/tmp/wapdir}
mkdir -p "$run"
if [ "$1" = stop ]; then
    for p in nginx mono sql; do
        [ -f "$run/$p.pid" ] || continue
        pid=$(cat "$run/$p.pid"); rm -f "$run/$p.pid"
        kill "$pid" && while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
    done
    exit 0
fi
wait_port() {
    for _ in $(seq 100); do (echo > "/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.2; done
    echo "nothing answers on 127.0.0.1:$1" >&2; exit 1
}
dotnet stubs/SqlServer/bin/SqlServer.dll 14330 "$run/wap.db" web/App_Data/schema.sql > "$run/sql.log" 2>&1 &
echo $! > "$run/sql.pid"
wait_port 14330
fastcgi-mono-server4 --applications=/:"$root/web" --socket=tcp:127.0.0.1:9000 > "$run/mono.log" 2>&1 &
echo $! > "$run/mono.pid"
wait_port 9000
nginx -p "$root/" -c "$root/nginx.conf" -g "pid $run/nginx.pid; error_log $run/nginx.log;"
wait_port 8080
echo "site: http://127.0.0.1:8080/  admin: http://127.0.0.1:8080/Manager/"
