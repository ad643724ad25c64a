#!/usr/bin/env bash
# Builds the site and serves it: nginx on 127.0.0.1:PORT in front of Mono's FastCGI server on
# 127.0.0.1:PORT+1. Usage: ./start.sh [PORT] [SITE]. SITE (default site/) gets a copy of the built
# site and its own database, created from src/schema.sql when missing. SKIP_BUILD=1 serves the last
# build. Both servers keep running; stop them with: kill $(cat SITE/*.pid)
set -euo pipefail
cd "$(dirname "$0")"
port=${1:-8080}
site=$(realpath -m "${2:-site}")
[ -n "${SKIP_BUILD:-}" ] || dotnet build src/App.vbproj -nologo -v q
[ "$site" = "$PWD/site" ] || { mkdir -p "$site"; cp -r site/bin site/web.config site/App_JScript site/images "$site/"; }
mkdir -p "$site/App_Data"
[ -f "$site/App_Data/passwordstate.db" ] || sqlite3 "$site/App_Data/passwordstate.db" < src/schema.sql
sed "s|@SITE@|$site|g; s|@PORT@|$port|; s|@FASTCGI@|$((port + 1))|" nginx.conf > "$site/nginx.conf"
setsid fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$((port + 1)) > "$site/fastcgi.log" 2>&1 < /dev/null &
echo $! > "$site/fastcgi.pid"
nginx -c "$site/nginx.conf"
# Waits until the FastCGI server takes connections, so the first request does not fail.
for _ in $(seq 120); do (exec 3<> "/dev/tcp/127.0.0.1/$((port + 1))") 2> /dev/null && break; sleep 0.5; done
echo "Sign in: http://127.0.0.1:$port/signin.ashx?UserID=admin&PrivilegedAccountID=1&CredentialDescription=Domain%20Admin"
