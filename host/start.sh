#!/usr/bin/env bash
# Installs what is missing, builds the site and starts it on http://127.0.0.1:8080/ with the
# Oracle stand-in (a fresh database) and the sign-in stand-in, and leaves it running.
# host/stop.sh stops it.
set -eu
top=$(cd "$(dirname "$0")/.." && pwd)
cd "$top"
need=""
for pair in mariadbd:mariadb-server mariadb:mariadb-client nginx:nginx-light fastcgi-mono-server4:mono-fastcgi-server4 curl:curl; do
  command -v "${pair%%:*}" >/dev/null || need="$need ${pair#*:}"
done
if [ -n "$need" ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q --no-install-recommends $need
fi
dotnet build src/App.vbproj -nologo -v q
dotnet build stubs/SignIn.vbproj -nologo -v q
mkdir -p .data
bash stubs/oracle.sh
bash host/stop.sh web
nohup fastcgi-mono-server4 /applications=/:"$top" /socket=tcp:127.0.0.1:9000 > .data/fastcgi.log 2>&1 &
echo $! > .data/fastcgi.pid
nginx -p "$top/" -c host/nginx.conf
for _ in $(seq 60); do
  if curl -sf http://127.0.0.1:8080/Billing/BillingAjaxRequest.aspx >/dev/null; then
    echo "Site up at http://127.0.0.1:8080/"
    exit 0
  fi
  sleep 1
done
echo "The site did not answer; see .data/fastcgi.log and .data/nginx-error.log" >&2
exit 1
