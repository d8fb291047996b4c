#!/usr/bin/env bash
# Stops the web host (nginx and Mono's FastCGI server) and, unless the argument is "web", the
# Oracle stand-in.
top=$(cd "$(dirname "$0")/.." && pwd)
cd "$top"
[ -f .data/nginx.pid ] && nginx -p "$top/" -c host/nginx.conf -s quit 2>/dev/null
[ -f .data/fastcgi.pid ] && kill "$(cat .data/fastcgi.pid)" 2>/dev/null
rm -f .data/fastcgi.pid
if [ "${1:-}" != web ] && [ -f .data/mysqld.pid ]; then
  pid=$(cat .data/mysqld.pid)
  kill "$pid" 2>/dev/null
  for _ in $(seq 60); do kill -0 "$pid" 2>/dev/null || break; sleep 0.5; done
fi
true
