#!/usr/bin/env bash
# Stops the stand-in back end started by start.sh, by the process ids it wrote.
here="$(cd "$(dirname "$0")" && pwd)"
run="$here/run"
[ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null
[ -f "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null
rm -f "$run/nginx.pid" "$run/fastcgi.pid"
exit 0
