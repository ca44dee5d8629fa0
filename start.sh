#!/usr/bin/env bash
# Builds src/ and serves it at http://127.0.0.1:8080/service.asmx: Mono's FastCGI server stands in
# for IIS behind nginx. Ctrl-C or a TERM stops both.
set -e
cd "$(dirname "$0")"
dotnet build src/App.vbproj
fastcgi-mono-server4 --applications=/:"$PWD/src" --socket=tcp:127.0.0.1:9000 &
fastcgi=$!
nginx -c "$PWD/nginx.conf" &
web=$!
trap 'kill $fastcgi $web 2>/dev/null' EXIT
trap exit INT TERM
wait
