#!/usr/bin/env bash
# Stand-in for QuickBooks and its ODBC driver: installs what is missing (mariadb-server, odbc-mariadb,
# unixodbc), registers MariaDB Connector/ODBC under the QuickBooks driver name, starts a MariaDB server
# of its own on 127.0.0.1:$MYSQL_TCP_PORT whose connections land in the quickbooks database, and loads
# schema.sql there. Run as root; the server's data folder is $QUICKBOOKS_DATA.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
: "${MYSQL_TCP_PORT:=3307}" "${QUICKBOOKS_DATA:=/var/lib/quickbooks-standin}"
driver="QODBC Driver for QuickBooks"
socket="$QUICKBOOKS_DATA/mysqld.sock"

missing=()
for pkg in mariadb-server odbc-mariadb unixodbc; do
  dpkg -s "$pkg" >/dev/null 2>&1 || missing+=("$pkg")
done
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${missing[@]}"
fi

while odbcinst -q -d -n "$driver" >/dev/null 2>&1; do odbcinst -u -d -n "$driver" >/dev/null; done
odbcinst -i -d -f "$here/odbcinst.ini" >/dev/null

if [ ! -d "$QUICKBOOKS_DATA/mysql" ]; then
  mkdir -p "$QUICKBOOKS_DATA"
  chown mysql:mysql "$QUICKBOOKS_DATA"
  mariadb-install-db --no-defaults --user=mysql --datadir="$QUICKBOOKS_DATA" --auth-root-authentication-method=socket >/dev/null
fi
server_up() { mariadb-admin --no-defaults --socket="$socket" ping >/dev/null 2>&1; }
if ! server_up; then
  setsid mariadbd --no-defaults --user=mysql --datadir="$QUICKBOOKS_DATA" --socket="$socket" \
    --pid-file="$QUICKBOOKS_DATA/mysqld.pid" --bind-address=127.0.0.1 --port="$MYSQL_TCP_PORT" \
    --init-connect='USE quickbooks' </dev/null >"$QUICKBOOKS_DATA/server.log" 2>&1 &
  until server_up; do sleep 1; done
fi

# Once: root@localhost may sign in over TCP with no password and keeps rights on quickbooks only,
# so that the server's init-connect chooses that database for it.
if [ ! -d "$QUICKBOOKS_DATA/quickbooks" ]; then
  mariadb --no-defaults --socket="$socket" -e "CREATE DATABASE quickbooks;
    ALTER USER root@localhost IDENTIFIED VIA mysql_native_password USING PASSWORD('') OR unix_socket;
    REVOKE ALL PRIVILEGES, GRANT OPTION FROM root@localhost; GRANT ALL ON quickbooks.* TO root@localhost;"
fi
mariadb --no-defaults --socket="$socket" quickbooks <"$here/schema.sql"
