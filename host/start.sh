#!/bin/bash
# Serves the site on 127.0.0.1:PORT (8080 unless given) until stopped:
#   host/start.sh [PORT] [SITE]   (SITE: the site root, src/ unless given)
# Builds the site if needed and creates the database from the schema when it is missing.
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${1:-8080}
site=$(cd "${2:-$here/../src}" && pwd)
[ -f "$site/bin/App.dll" ] || dotnet build "$site/App.vbproj"
[ -f "$site/App_Data/hospital.db" ] || sqlite3 "$site/App_Data/hospital.db" < "$site/App_Data/schema.sql"
run=$(mktemp -d)
mkdir -p "$run/home"
sed -e "s|@PORT@|$port|g; s|@RUN@|$run|g; s|@SITE@|$site|g" "$here/nginx.conf" > "$run/nginx.conf"
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
HOME=$run/home MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$site" /socket=unix:"$run/fcgi.sock" /loglevels=Error &
nginx -c "$run/nginx.conf" -p "$run" &
wait
