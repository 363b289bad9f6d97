# DB2 stand-in: PostgreSQL, reached through unixODBC and the psqlODBC driver, plays the DB2
# server. Source this file (". stubs/db2-standin.sh"): it installs the ODBC packages where they
# are missing, starts a throwaway PostgreSQL cluster as the postgres user on a loopback port,
# creates the database anew with db2-standin.sql loaded, and exports DB2_STANDIN_CONNECTION.
db2_port=${DB2_STANDIN_PORT:-54329}
db2_data=/tmp/db2-standin-$db2_port
db2_sql=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)/db2-standin.sql

if ! dpkg -s postgresql unixodbc odbc-postgresql >/dev/null 2>&1; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql unixodbc odbc-postgresql >/dev/null || return 1
fi
db2_bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
if ! "$db2_bin/pg_isready" -q -h localhost -p "$db2_port"; then
    # A fresh cluster each start: nothing is left of an earlier one that was killed.
    rm -rf "$db2_data" && mkdir -p "$db2_data" && chown postgres "$db2_data" || return 1
    runuser -u postgres -- "$db2_bin/initdb" -D "$db2_data" -A trust -U postgres >/dev/null || return 1
    runuser -u postgres -- "$db2_bin/pg_ctl" -D "$db2_data" -w -l "$db2_data/server.log" \
        -o "-p $db2_port -k $db2_data -c listen_addresses=localhost" start >/dev/null || return 1
fi
PGOPTIONS="-c client_min_messages=warning" psql -q -h localhost -p "$db2_port" -U postgres -d postgres -v ON_ERROR_STOP=1 \
    -c 'DROP DATABASE IF EXISTS db2standin' -c 'CREATE DATABASE db2standin' >/dev/null || return 1
psql -q -h localhost -p "$db2_port" -U postgres -d db2standin -v ON_ERROR_STOP=1 -f "$db2_sql" >/dev/null || return 1
export DB2_STANDIN_CONNECTION="Driver={PostgreSQL Unicode};Server=localhost;Port=$db2_port;Database=db2standin;Uid=postgres;Initial Catalog=db2standin"
