#!/bin/bash
# Starts a private PostgreSQL (the host database's replacement) on 127.0.0.1, as user postgres,
# with its data folder under /tmp, and creates the database "welvora" from welvora.sql.
# Prints the Npgsql connection string. Stop it with: stop.sh
set -e
here="$(cd "$(dirname "$0")" && pwd)"
bin=/usr/lib/postgresql/15/bin
data=/tmp/welvora-pg
port=${WELVORA_PG_PORT:-55432}
if [ ! -d "$data" ]; then
  install -d -o postgres "$data"
  su postgres -c "$bin/initdb -D $data -A trust -U postgres" >/dev/null
fi
su postgres -c "$bin/pg_ctl -D $data status" >/dev/null ||
  su postgres -c "$bin/pg_ctl -D $data -o '-c listen_addresses=127.0.0.1 -p $port -k /tmp' -l $data.log -w start" >/dev/null
if ! psql -h 127.0.0.1 -p $port -U postgres -tAc "select 1 from pg_database where datname='welvora'" | grep -q 1; then
  psql -q -h 127.0.0.1 -p $port -U postgres -c "create database welvora"
  psql -q -h 127.0.0.1 -p $port -U postgres -d welvora -f "$here/welvora.sql"
fi
echo "Host=127.0.0.1;Port=$port;Username=postgres;Database=welvora"
