#!/usr/bin/env bash
# Starts MariaDB (loading schema.sql), builds the site and serves src/ with fastcgi-mono-server4 behind
# nginx on http://127.0.0.1:8080/. With a command, runs it against the site, then stops the site and
# exits with the command's status; without one, serves until stopped.
set -e
cd "$(dirname "$0")"
service mariadb start >/dev/null
mariadb < schema.sql
dotnet build src/App.vbproj -nologo -v q
run=$(mktemp -d)
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > "$run/mono.log" 2>&1 &
mono=$!
nginx -p "$run" -c "$PWD/nginx.conf"
stop() { nginx -p "$run" -c "$PWD/nginx.conf" -s stop; kill $mono; }
trap stop EXIT
for i in $(seq 60); do
    curl -so /dev/null http://127.0.0.1:8080/ && break
    sleep 1
done
echo "Serving http://127.0.0.1:8080/"
if [ $# -eq 0 ]; then wait $mono; fi
"$@"
