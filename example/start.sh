#!/usr/bin/env bash
# Starts the example on loopback: the database, the handler built into example/bin, Mono's FastCGI
# server on 127.0.0.1:9000 and nginx on 127.0.0.1:8080 in front of it. Safe to run again.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
run=${POSMYSQL_RUN_DIR:-/var/tmp/posmysql-example}
mkdir -p "$run"
bash "$here/../db/start.sh"
dotnet build "$here/Example.vbproj"
for pidfile in "$run/fastcgi.pid" "$run/nginx.pid"; do
  [ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
done
sleep 1
setsid fastcgi-mono-server4 /applications=/:"$here" /socket=tcp:127.0.0.1:9000 </dev/null >"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"
for _ in $(seq 30); do (exec 3<>/dev/tcp/127.0.0.1/9000) 2>/dev/null && break; sleep 1; done
nginx -c "$here/nginx.conf" -g "pid $run/nginx.pid; error_log $run/nginx.log;"
echo "Example on http://127.0.0.1:8080/products"
