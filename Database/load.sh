#!/usr/bin/env bash
# Starts the machine's PostgreSQL cluster (made first when there is none) when it is down, then
# makes the database garmerix anew (owner garmerix, password garmerix) and loads schema.sql,
# procedures.sql and the further .sql files given into it.
set -eu
cd "$(dirname "$0")"
[ -n "$(pg_lsclusters -h)" ] || pg_createcluster "$(ls /usr/lib/postgresql | sort -n | tail -n 1)" main
cluster=$(pg_lsclusters -h | head -n 1)
read -r version name port status _ <<< "$cluster"
[ "$status" = online ] || pg_ctlcluster "$version" "$name" start
psql_() { su postgres -c "PGOPTIONS=-cclient_min_messages=warning psql -v ON_ERROR_STOP=1 -q $*"; }
psql_ "-c \"DROP DATABASE IF EXISTS garmerix WITH (FORCE)\""
psql_ "-c \"DO \\\$\\\$ BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'garmerix') THEN CREATE ROLE garmerix LOGIN PASSWORD 'garmerix'; END IF; END \\\$\\\$\""
psql_ "-c \"CREATE DATABASE garmerix OWNER garmerix ENCODING 'UTF8' LC_COLLATE 'C' LC_CTYPE 'C' TEMPLATE template0\""
for f in schema.sql procedures.sql "$@"; do
    PGOPTIONS=-cclient_min_messages=warning PGPASSWORD=garmerix psql -v ON_ERROR_STOP=1 -q -o /dev/null -h 127.0.0.1 -U garmerix -d garmerix -f "$f"
done
