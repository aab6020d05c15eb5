#!/usr/bin/env bash
# Stand-in for QuickBooks and its ODBC driver: installs what is missing (postgresql, odbc-postgresql,
# unixodbc), registers psqlODBC under the QuickBooks driver name, starts PostgreSQL on loopback and
# loads schema.sql into the database that the PG* variables below name.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
: "${PGHOST:=127.0.0.1}" "${PGDATABASE:=quickbooks}" "${PGUSER:=quickbooks}" "${PGPASSWORD:=quickbooks}"
export PGHOST PGDATABASE PGUSER PGPASSWORD

missing=()
for pkg in postgresql odbc-postgresql unixodbc; do
  dpkg -s "$pkg" >/dev/null 2>&1 || missing+=("$pkg")
done
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${missing[@]}"
fi

odbcinst -q -d -n "QODBC Driver for QuickBooks" >/dev/null 2>&1 || odbcinst -i -d -f "$here/odbcinst.ini"

version=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$version main" || pg_createcluster "$version" main
pg_ctlcluster "$version" main start 2>/dev/null || true
as_postgres() { env -u PGHOST -u PGDATABASE -u PGUSER -u PGPASSWORD runuser -u postgres -- "$@"; }
until as_postgres psql -h /var/run/postgresql -Atc 'select 1' >/dev/null 2>&1; do sleep 1; done
as_postgres psql -h /var/run/postgresql -Atc "select 1 from pg_roles where rolname = '$PGUSER'" | grep -q 1 ||
  as_postgres psql -h /var/run/postgresql -c "create role \"$PGUSER\" login password '$PGPASSWORD'"
as_postgres psql -h /var/run/postgresql -Atc "select 1 from pg_database where datname = '$PGDATABASE'" | grep -q 1 ||
  as_postgres createdb -h /var/run/postgresql -O "$PGUSER" "$PGDATABASE"
psql -q -v ON_ERROR_STOP=1 -f "$here/schema.sql"
