#!/usr/bin/env bash
# Stops the site started by scripts/start.sh on PORT ($1 or $PORT, default 8080).
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/run/${1:-${PORT:-8080}}
[ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null
[ -f "$RUN/fastcgi.pid" ] && pkill -P "$(cat "$RUN/fastcgi.pid")" 2>/dev/null; [ -f "$RUN/fastcgi.pid" ] && kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null
rm -f "$RUN/nginx.pid" "$RUN/fastcgi.pid"
