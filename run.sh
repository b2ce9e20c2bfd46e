#!/usr/bin/env bash
# Builds the blog engine. "./run.sh start" also starts the site and its services on loopback until
# Ctrl-C; "./run.sh test" starts them on a fresh database and mail folder and runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
dotnet build web/App.vbproj -nologo -v q -clp:ErrorsOnly
dotnet build stubs/SqlServer -nologo -v q -clp:ErrorsOnly
[ -z "${1:-}" ] && exit 0
DATA=$ROOT/data
[ "$1" = test ] && DATA=$ROOT/data/test && rm -rf "$DATA"
mkdir -p "$DATA"/mail/{tmp,new,cur} data/nginx web/uploads
PIDS=()
stop() { kill "${PIDS[@]}" 2>/dev/null || true; wait 2>/dev/null || true; }
trap stop EXIT
trap 'exit 130' INT TERM
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll --port 1433 --db "$DATA/blog.db" >"$DATA/sql.log" 2>&1 & PIDS+=($!)
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$DATA/mail" >"$DATA/mail.log" 2>&1 & PIDS+=($!)
(cd web && exec fastcgi-mono-server4 /applications=/:"$ROOT/web" /socket=tcp:127.0.0.1:9000) >"$DATA/site.log" 2>&1 & PIDS+=($!)
nginx -p "$ROOT/" -c nginx.conf >"$DATA/nginx.log" 2>&1 & PIDS+=($!)
for _ in $(seq 120); do
  curl -sf -o /dev/null http://localhost:8080/admin/dotblogDBcreation.aspx && break
  sleep 1
done
WEBDATA=$(sed -n 's/.*key="WebData" value="\([^"]*\)".*/\1/p' web/Web.config)
if [ "$1" = test ]; then
  DOTBLOG_WEBDATA=$WEBDATA DOTBLOG_MAIL=$DATA/mail DOTBLOG_UPLOADS=$ROOT/web/uploads dotnet test tests -nologo
else
  echo "The blog is at http://localhost:8080/"
  echo "First step: http://localhost:8080/admin/dotblogDBcreation.aspx with the connection string $WEBDATA"
  echo "Ctrl-C stops it all."
  wait
fi
