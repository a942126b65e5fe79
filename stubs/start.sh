#!/usr/bin/env bash
# Installs what the program and its tests need, and starts the stand-ins:
# JBOX's database (PostgreSQL, DSN tosho), an office proxy (tinyproxy) and the cloud backup server (CloudServer).
set -euo pipefail
stubs=$(cd "$(dirname "$0")" && pwd)
run=/tmp/jbox-stubs
packages="mono-complete xvfb xauth fonts-ipafont-gothic unixodbc odbc-postgresql postgresql tinyproxy-bin curl"
if ! dpkg -s $packages >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends $packages
fi
mkdir -p "$run/store"
chmod 777 "$run"

# JBOX's database: the role holds the 7.0 password of the code, so DsnOpen75 is refused and DsnOpen70 connects.
version=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$version main" || pg_createcluster "$version" main
pg_ctlcluster "$version" main status >/dev/null || pg_ctlcluster "$version" main start
as_postgres() { runuser -u postgres -- psql -q "$@"; }
as_postgres -tAc "SELECT 1 FROM pg_roles WHERE rolname = 'jboxuser'" | grep -q 1 ||
    as_postgres -c "CREATE ROLE jboxuser LOGIN PASSWORD '<DB_PASSWORD_70>'"
as_postgres -tAc "SELECT 1 FROM pg_database WHERE datname = 'tosho'" | grep -q 1 ||
    as_postgres -c "CREATE DATABASE tosho OWNER jboxuser"
PGOPTIONS='-c client_min_messages=warning' PGPASSWORD='<DB_PASSWORD_70>' psql -q -h localhost -p 5432 -U jboxuser -d tosho -f "$stubs/jbox-db.sql"

# The office proxy. Mono sends requests for 127.0.0.1 and localhost past any proxy, and resolves the machine's own
# host name to its interface address: the name jbox-cloud reaches the cloud stand-in on loopback, through a proxy too.
grep -q "jbox-cloud" /etc/hosts || echo "127.0.0.1 jbox-cloud" >> /etc/hosts
[ -f "$run/tinyproxy.pid" ] && kill -0 "$(cat "$run/tinyproxy.pid")" 2>/dev/null || tinyproxy -c "$stubs/tinyproxy.conf"

# The cloud backup server, holding the sample library's account.
if ! curl -sf -d sid=TEST http://127.0.0.1:5080/Sync/ >/dev/null; then
    dotnet build "$stubs/CloudServer" -v q -nologo
    setsid nohup dotnet "$stubs/CloudServer/bin/Debug/net10.0/CloudServer.dll" --urls http://127.0.0.1:5080 \
        --LicenseKey SAMPLE-LIB-0001 --Password sample-pass --Store "$run/store" >"$run/cloud.log" 2>&1 &
    for _ in $(seq 60); do
        curl -sf -d sid=TEST http://127.0.0.1:5080/Sync/ >/dev/null && break
        sleep 1
    done
fi
curl -sf -d sid=TEST http://127.0.0.1:5080/Sync/ | grep -q "Auth Error 001"
