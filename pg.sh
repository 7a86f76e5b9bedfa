#!/usr/bin/env bash
# Runs a command against a throwaway PostgreSQL 15 server of its own on this machine, loaded with
# src/schema.sql, with the connection string in HMAIL_CONNECTION; stops the server afterwards.
# Usage: bash pg.sh COMMAND...
set -eu
cd "$(dirname "$0")"
bin=/usr/lib/postgresql/15/bin
if [ ! -x $bin/postgres ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql-15
fi
as=""
[ "$(id -u)" = 0 ] && as="runuser -u postgres --"
dir=$(mktemp -d)
chmod 755 "$dir"
[ -n "$as" ] && chown postgres "$dir"
trap '$as $bin/pg_ctl stop -D "$dir/data" -m fast >/dev/null || true; rm -rf "$dir"' EXIT
$as $bin/initdb -D "$dir/data" -U postgres -A trust >/dev/null
$as $bin/pg_ctl start -D "$dir/data" -w -l "$dir/log" -o "-c listen_addresses='' -k $dir" >/dev/null
psql -q -h "$dir" -U postgres -d postgres -v ON_ERROR_STOP=1 -f src/schema.sql
export HMAIL_CONNECTION="Host=$dir;Username=postgres;Database=postgres"
"$@"
