#!/usr/bin/env bash
# Builds the site and serves it at http://127.0.0.1:${PORT:-8080}/ (nginx + fastcgi-mono-server4).
# BUILD=0 skips the build. Stops both servers on Ctrl-C or TERM.
set -eu
top=$(cd "$(dirname "$0")" && pwd)
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-$((PORT + 1000))}
RUN=${RUN:-/tmp/esweb-$PORT}
web="$top/ESWeb/src"
if [ "${BUILD:-1}" != 0 ]; then
  dotnet build "$web/ESWeb.vbproj" -nologo -v q
fi
rm -rf "$RUN" && mkdir -p "$RUN"
mkdir -p "$web/chart" "$web/tmpStyles"   # the pictures the site draws (charts, the verification code); the form page's CSS files
sed -e "s|@PORT@|$PORT|g" -e "s|@FCGI_PORT@|$FCGI_PORT|g" -e "s|@RUN@|$RUN|g" "$top/run/nginx.conf" > "$RUN/nginx.conf"
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$web" /socket=tcp:127.0.0.1:$FCGI_PORT /printlog=False > "$RUN/fastcgi.log" 2>&1 &
fcgi=$!
nginx -c "$RUN/nginx.conf" -p "$RUN" &
ngx=$!
trap 'kill $fcgi $ngx 2>/dev/null; wait 2>/dev/null' EXIT
trap 'exit 0' INT TERM
echo "Serving http://127.0.0.1:$PORT/ (logs in $RUN)"
wait
