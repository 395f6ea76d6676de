#!/usr/bin/env bash
# Starts the SQL Server stand-in: Debian's PostgreSQL on loopback, then the TDS listener on
# 127.0.0.1:${SQLSTANDIN_PORT:-14330} (run on the .NET SDK's runtime). Safe to run again.
set -euo pipefail
cd "$(dirname "$0")"
PORT="${SQLSTANDIN_PORT:-14330}"
export DEBIAN_FRONTEND=noninteractive
if ! command -v pg_ctlcluster >/dev/null || ! ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1; then
  apt-get update -qq && apt-get install -y -qq postgresql postgresql-contrib >/dev/null
fi
VER=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$VER main" || pg_createcluster "$VER" main >/dev/null
pg_ctlcluster "$VER" main start 2>/dev/null || true
for i in $(seq 1 30); do pg_isready -q -h 127.0.0.1 && break; sleep 1; done
# every SqlClient session of the suite holds one PostgreSQL session: room for the pools of all programs
if [ "$(su postgres -c "psql -qAtc 'SHOW max_connections'")" -lt 400 ]; then
  su postgres -c "psql -qc 'ALTER SYSTEM SET max_connections = 400'" && pg_ctlcluster "$VER" main restart
  for i in $(seq 1 30); do pg_isready -q -h 127.0.0.1 && break; sleep 1; done
fi
su postgres -c "psql -qAtc \"SELECT 1 FROM pg_roles WHERE rolname = 'sqlstandin'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"CREATE ROLE sqlstandin LOGIN SUPERUSER PASSWORD 'sqlstandin'\""
# a SQL login is a role with its password, which PostgreSQL checks (Debian's pg_hba asks for it on 127.0.0.1)
su postgres -c "psql -qAtc \"SELECT 1 FROM pg_roles WHERE rolname = 'sa'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"CREATE ROLE sa LOGIN SUPERUSER PASSWORD 'sa'\""
if (exec 3<>/dev/tcp/127.0.0.1/"$PORT") 2>/dev/null; then echo "SQL Server stand-in already answers on $PORT"; exit 0; fi
dotnet build -c Release -nologo -v q SqlServer.csproj >/tmp/sqlstandin-build.log 2>&1 || { cat /tmp/sqlstandin-build.log; exit 1; }
nohup dotnet bin/Release/net10.0/SqlServerStandIn.dll --port "$PORT" >/tmp/sqlstandin.log 2>&1 &
for i in $(seq 1 60); do
  if (exec 3<>/dev/tcp/127.0.0.1/"$PORT") 2>/dev/null; then echo "SQL Server stand-in on 127.0.0.1:$PORT"; exit 0; fi
  sleep 1
done
cat /tmp/sqlstandin.log; exit 1
