#!/usr/bin/env bash
# Builds and starts the stand-ins: SqlServer (for SQL Server, on 127.0.0.1:1433, user sa, password
# StandIn1) and Site (for the ordering site and the internet check, a proxy on 127.0.0.1:8888). The
# first time it makes a stand-in CA and the site's certificate and makes Mono trust the CA.
# Files go to stubs/run/. Then it runs the given command with MONO_IOMAP=all and http_proxy set,
# and stops the stand-ins when that ends.
# Usage: bash stubs/start.sh COMMAND...
set -e
cd "$(dirname "$0")"
run=$PWD/run
mkdir -p "$run/site"
for p in SqlServer Site; do dotnet build -v q -nologo "$p/$p.vbproj" > "$run/build-$p.log" || { cat "$run/build-$p.log"; exit 1; }; done
if [ ! -f "$run/site.pfx" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Ordering site stand-in CA $(date +%s%N)" -keyout "$run/ca.key" -out "$run/ca.crt" 2> /dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=www.upload-host.example" -keyout "$run/site.key" -out "$run/site.csr" 2> /dev/null
  openssl x509 -req -days 3650 -in "$run/site.csr" -CA "$run/ca.crt" -CAkey "$run/ca.key" -CAcreateserial -out "$run/site.crt" \
    -extfile <(printf "subjectAltName=DNS:www.upload-host.example\nextendedKeyUsage=serverAuth") 2> /dev/null
  openssl pkcs12 -export -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -inkey "$run/site.key" -in "$run/site.crt" -out "$run/site.pfx"
  cert-sync --user "$run/ca.crt" > /dev/null
fi
rm -f "$run/store.db"
mono SqlServer/bin/Debug/net48/SqlServer.exe "$run/store.db" sa StandIn1 1433 rows.sql > "$run/sqlserver.log" 2>&1 &
sql=$!
mono Site/bin/Debug/net48/Site.exe 8888 "$run/site" "$run/site.pfx" > "$run/site.log" 2>&1 &
site=$!
trap 'kill $sql $site 2> /dev/null' EXIT
for i in $(seq 50); do grep -q 1433 "$run/sqlserver.log" && grep -q 8888 "$run/site.log" && break; sleep 0.2; done
export ITEMUPLOAD_STANDINS=$run
cd "$OLDPWD"
MONO_IOMAP=all http_proxy=http://127.0.0.1:8888 "$@"
