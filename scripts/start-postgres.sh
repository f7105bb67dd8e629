#!/usr/bin/env bash
# Starts this machine's PostgreSQL on loopback (installing it where missing) and sets up the role
# and database that the tests and the example use. Already running is fine.
set -euo pipefail

if ! ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi

version=$(ls /usr/lib/postgresql | sort -V | tail -n 1)
if ! pg_lsclusters -h | grep -q "^$version main "; then
  pg_createcluster "$version" main
fi
pg_conftool "$version" main set listen_addresses localhost
pg_ctlcluster "$version" main status >/dev/null || pg_ctlcluster "$version" main start

as_postgres() { runuser -u postgres -- "$@"; }
as_postgres psql -qc "DO \$\$ BEGIN
  IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'accessor') THEN
    CREATE ROLE accessor LOGIN PASSWORD 'accessor';
  END IF;
END \$\$;"
as_postgres psql -tAc "SELECT 1 FROM pg_database WHERE datname = 'accessor_test'" | grep -q 1 \
  || as_postgres createdb -O accessor accessor_test
