#!/usr/bin/env bash
# Starts the stand-in for the ERP's SQL Server: PostgreSQL 15 (cluster 15/main) with the database
# lanrevan made from erp.sql, and the TDS listener on 127.0.0.1. Run as root. Prints the connection string.
set -eu
cd "$(dirname "$0")"
PORT=${LANREVAN_PORT:-14330}
espera() { for _ in $(seq 60); do "$@" && return 0; sleep 1; done; echo "timed out: $*" >&2; return 1; }
escucha() { (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null; }
# no server answers (2): one that was killed leaves its lock files behind, naming a PID that may be alive again
pg_isready -q -h localhost || [ $? -ne 2 ] || {
  rm -f /var/run/postgresql/.s.PGSQL.5432.lock /var/lib/postgresql/15/main/postmaster.pid
  pg_ctlcluster 15 main start >&2 || true
}
espera pg_isready -q -h localhost
if [ -z "$(su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname='lanrevan'\"")" ]; then
  su postgres -c "psql -q -c \"ALTER USER postgres PASSWORD 'lanrevan'\" -c 'CREATE DATABASE lanrevan'"
  su postgres -c "psql -q -v ON_ERROR_STOP=1 -d lanrevan" < erp.sql
fi
if ! escucha; then
  dotnet build -v q -nologo TdsStandIn.vbproj >&2
  nohup dotnet bin/Debug/net10.0/TdsStandIn.dll "$PORT" "Host=localhost;Username=postgres;Password=lanrevan;Database=lanrevan" > /tmp/lanrevan-tds.log 2>&1 &
  espera escucha
fi
echo "Data Source=127.0.0.1,$PORT;User ID=sa;Password=lanrevan"
