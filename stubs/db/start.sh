#!/bin/bash
# Stands in for the host's database server: installs PostgreSQL where it is missing, starts it,
# makes the role and database that the EDD_CONNECTION setting names (localhost by default) and
# loads the schema and seed rows anew.
set -e
here=$(cd "$(dirname "$0")" && pwd)
conn=${EDD_CONNECTION:-Host=localhost;Username=edd;Password=edd;Database=edd}
setting() { echo "$conn" | tr ';' '\n' | sed -n "s/^$1=//p"; }
user=$(setting Username) password=$(setting Password) db=$(setting Database)
if ! command -v pg_ctlcluster >/dev/null; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q postgresql
fi
pg_lsclusters -h | while read -r version name _; do pg_ctlcluster "$version" "$name" start || true; done
until pg_isready -q -h localhost; do sleep 1; done
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<SQL
drop database if exists "$db";
drop role if exists "$user";
create role "$user" login password '$password';
create database "$db" owner "$user";
SQL
PGPASSWORD=$password psql -q -h localhost -U "$user" -d "$db" -v ON_ERROR_STOP=1 -f "$here/schema.sql" -f "$here/seed.sql"
