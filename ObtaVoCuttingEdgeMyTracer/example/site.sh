#!/usr/bin/env bash
# Starts or stops the example site: fastcgi-mono-server4 for this folder behind nginx on 127.0.0.1.
# Usage: bash site.sh start [port]   (default port 8091)
#        bash site.sh stop [port]
set -e
site=$(cd "$(dirname "$0")" && pwd)
port=${2:-8091}
fcgi=$((port + 1))
run=${TMPDIR:-/tmp}/mytracer-site-$port

stop() {
  [ -f "$run/nginx.pid" ] && nginx -c "$run/nginx.conf" -s stop 2>/dev/null || true
  [ -f "$run/mono.pid" ] && kill "$(cat "$run/mono.pid")" 2>/dev/null || true
  rm -rf "$run"
}

case "$1" in
  start)
    stop
    mkdir -p "$run"
    sed -e "s|@PORT@|$port|g" -e "s|@FCGI_PORT@|$fcgi|g" -e "s|@RUN@|$run|g" -e "s|@SITE@|$site|g" \
      "$site/nginx.conf" > "$run/nginx.conf"
    nohup fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$fcgi > "$run/mono.log" 2>&1 &
    echo $! > "$run/mono.pid"
    nginx -c "$run/nginx.conf"
    # The first request compiles the page; wait until the site answers.
    for _ in $(seq 60); do
      curl -sf -o /dev/null "http://127.0.0.1:$port/Untraced.aspx" && { echo "site: http://127.0.0.1:$port/"; exit 0; }
      sleep 1
    done
    echo "site did not start; see $run" >&2; exit 1 ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop [port]" >&2; exit 2 ;;
esac
