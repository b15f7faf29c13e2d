#!/bin/bash
# Sets up this machine (Debian, as root): the packages, PostgreSQL started, and the database with the sample data where it is new.
set -e
cd "$(dirname "$0")"
packages="mono-devel mono-fastcgi-server4 nginx-light postgresql"
dpkg -s $packages >/dev/null 2>&1 || { apt-get update; DEBIAN_FRONTEND=noninteractive apt-get install -y $packages; }
pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
if ! su postgres -c "psql -tAc \"select 1 from pg_database where datname = 'pharmacy'\"" | grep -q 1; then
  su postgres -c "psql -qc \"create role pharmacy login password 'pharmacy'\"; createdb -O pharmacy pharmacy"
  PGPASSWORD=pharmacy psql -h 127.0.0.1 -U pharmacy -q -v ON_ERROR_STOP=1 -f db/schema.sql -f db/sample.sql pharmacy
fi
