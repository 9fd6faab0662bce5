#!/usr/bin/env bash
# Builds and starts the site (nginx, fastcgi-mono-server4, and the SQL Server stand-in of stubs/).
#   ./run.sh        serves http://127.0.0.1:$WEB_PORT/FrmDailyFee.aspx until Ctrl-C
#   ./run.sh test   runs the tests against it, stops it, and exits with the tests' code
# Settings: WEB_PORT (8080), FCGI_PORT (9000), DATA_SQL (src/App_Data/ObbeNor.sql); the stand-in's
# port is the one in src/Web.config's connection string.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
WEB_PORT=${WEB_PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
DATA_SQL=$(realpath "${DATA_SQL:-src/App_Data/ObbeNor.sql}")
DB_PORT=$(grep -o '127\.0\.0\.1,[0-9]*' src/Web.config | cut -d, -f2)
PKGS="mono-runtime mono-mcs libmono-system-web4.0-cil libmono-system-data4.0-cil mono-fastcgi-server4 nginx-light"
if ! dpkg -s $PKGS >/dev/null 2>&1; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q --no-install-recommends $PKGS
fi
dotnet build src -v q -nologo
dotnet build stubs -c Release -v q -nologo
TMP=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$TMP"' EXIT
dotnet stubs/bin/Release/net10.0/SqlServerStandIn.dll "$DB_PORT" "$DATA_SQL" "$TMP/db.sqlite" &
fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:"$FCGI_PORT" &
sed -e "s|@TMP@|$TMP|g; s|@SITE@|$ROOT/src|; s|@WEB_PORT@|$WEB_PORT|; s|@FCGI_PORT@|$FCGI_PORT|" nginx.conf > "$TMP/nginx.conf"
nginx -c "$TMP/nginx.conf" &
export SITE_URL=http://127.0.0.1:$WEB_PORT/FrmDailyFee.aspx
for i in $(seq 60); do curl -sf -o /dev/null "$SITE_URL" && break; sleep 2; done
if [ "${1:-}" = test ]; then
    dotnet test tests -nologo | tee "$TMP/test.log" && status=0 || status=$?
    # The closing line in the plain form: "N passed, N failed".
    grep -o 'Failed: *[0-9]*, Passed: *[0-9]*' "$TMP/test.log" | awk '{print "tests: " $4 " passed, " $2+0 " failed"}'
    exit $status
else
    echo "Open $SITE_URL"
    wait
fi
