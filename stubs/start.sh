# Sourced by test.sh and the example: installs the Debian packages that are missing (Mono for
# 001_part, PostgreSQL), starts PostgreSQL, (re)creates the catalog named by $1 with the
# invoicing database (001_part/sql), the electronic-invoicing stand-in (stubs/facturacion) and the
# data files that follow, then builds and starts the SQL Server stand-in on 127.0.0.1:1433.
# Sets STANDIN_PID; the caller stops it.
catalog=$1; shift
bash stubs/install.sh mono-devel libmono-system-web4.0-cil libmono-system-data4.0-cil postgresql
# The machine's first cluster (made where there is none) is started; one that won't start, such as one
# left broken by a killed server, is made anew: it holds nothing but what this script loads.
pg_lsclusters -h | grep -q . || pg_createcluster "$(ls /usr/lib/postgresql | sort -V | tail -n 1)" main >/dev/null
read -r version name PGPORT _ <<< "$(pg_lsclusters -h | head -n 1)"
export PGPORT
if ! pg_ctlcluster "$version" "$name" start >/dev/null && ! pg_isready -q; then
  pg_dropcluster --stop "$version" "$name"
  pg_createcluster --start -p "$PGPORT" "$version" "$name" >/dev/null
fi
runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 <<SQL
SET client_min_messages = warning;
SELECT 'CREATE ROLE facturas LOGIN' WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'facturas') \gexec
ALTER ROLE facturas PASSWORD 'facturas';
DROP DATABASE IF EXISTS $catalog WITH (FORCE);
CREATE DATABASE $catalog OWNER facturas;
SQL
for f in 001_part/sql/*.sql stubs/facturacion/*.sql "$@"; do
  PGPASSWORD=facturas psql -q -h 127.0.0.1 -U facturas -d "$catalog" -v ON_ERROR_STOP=1 -f "$f" >/dev/null
done
dotnet build stubs/sqlserver/SqlServerStandIn.csproj -v q -nologo
dotnet stubs/sqlserver/bin/Debug/net10.0/SqlServerStandIn.dll &
STANDIN_PID=$!
for _ in $(seq 50); do (echo >/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
