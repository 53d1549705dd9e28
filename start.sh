#!/usr/bin/env bash
# Installs what is missing, builds the site, starts PostgreSQL with the schema, then
# fastcgi-mono-server4 and nginx on 127.0.0.1:8080, and prints the page's address.
set -euo pipefail
cd "$(dirname "$0")"
here=$PWD

missing=()
for package in mono-complete mono-fastcgi-server4 nginx-light postgresql binutils-mingw-w64-x86-64 cpp; do
    dpkg -s "$package" >/dev/null 2>&1 || missing+=("$package")
done
if [ ${#missing[@]} -gt 0 ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${missing[@]}"
fi

dotnet build src/App.vbproj -nologo -v q

cluster=$(pg_lsclusters -h | head -n 1 | awk '{print $1" "$2}')
pg_ctlcluster $cluster start >/dev/null 2>&1 || pg_ctlcluster $cluster status >/dev/null
runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 <<'SQL'
SELECT 'CREATE ROLE cssd LOGIN PASSWORD ''cssd''' WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'cssd')\gexec
SELECT 'CREATE DATABASE cssd OWNER cssd' WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = 'cssd')\gexec
SQL
PGPASSWORD=cssd PGOPTIONS="-c client_min_messages=warning" psql -h 127.0.0.1 -U cssd -d cssd -q -v ON_ERROR_STOP=1 -f src/schema.sql

mkdir -p run/tmp
[ -f run/nginx.pid ] && nginx -p "$here/" -c nginx.conf -s stop 2>/dev/null && sleep 1
pkill -f "fastcgi-mono-server4.exe /applications=/:$here/site" && sleep 1
nohup fastcgi-mono-server4 /applications=/:"$here/site" /socket=tcp:127.0.0.1:9000 >run/mono.log 2>&1 &
nginx -p "$here/" -c nginx.conf

url=http://127.0.0.1:8080/CSSD/CSSDHome.aspx
for _ in $(seq 60); do
    curl -sf -o /dev/null "$url" && break
    sleep 1
done
echo "CSSD home: $url (sign in first: http://127.0.0.1:8080/SignIn)"
