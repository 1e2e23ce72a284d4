#!/bin/bash
# Builds the site and serves src/ on http://127.0.0.1:PORT/ (PORT is the first argument, 8080 if none)
# with Mono's fastcgi-mono-server4 behind nginx, in the foreground; Ctrl+C stops both.
set -e
cd "$(dirname "$0")"
port=${1:-8080}
dotnet build src/WebApplication1.vbproj -nologo -v q
run=$(mktemp -d)
mkdir "$run/tmp"
sed -e "s|@PORT@|$port|" -e "s|@SRC@|$PWD/src|" -e "s|@RUN@|$run|" nginx.conf > "$run/nginx.conf"
trap exit INT TERM
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$run"' EXIT
PATH="$PWD/stubs:$PATH" fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=unix:"$run/fastcgi.sock" &
nginx -p "$run" -c "$run/nginx.conf" -g "daemon off; user $(id -un);" &
echo "Serving http://127.0.0.1:$port/WebForm1.aspx"
wait -n
