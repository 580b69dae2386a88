#!/usr/bin/env bash
# Installs Mono and Xvfb where they are missing, and starts a PostgreSQL server of its own on
# 127.0.0.1:5432 with the database elrovex made from stubs/elrovex.sql. Run it as root.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v xauth >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth
fi
pg=/usr/lib/postgresql/15/bin
data=/var/lib/postgresql/elrovex
export PGPASSWORD=YOUR_DB_PASSWORD
if [ ! -d "$data" ]; then
    runuser -u postgres -- bash -c "$pg/initdb -D $data -U postgres -E UTF8 --locale=C --auth=scram-sha-256 --pwfile=<(echo $PGPASSWORD)"
fi
if ! runuser -u postgres -- $pg/pg_ctl -D "$data" status >/dev/null; then
    runuser -u postgres -- $pg/pg_ctl -D "$data" -w -l "$data/server.log" -o "-h 127.0.0.1 -p 5432 -k /tmp" start
fi
if [ -z "$(psql -h 127.0.0.1 -U postgres -tAc "select 1 from pg_database where datname = 'elrovex'")" ]; then
    psql -h 127.0.0.1 -U postgres -c "create database elrovex"
    psql -h 127.0.0.1 -U postgres -d elrovex -v ON_ERROR_STOP=1 -f stubs/elrovex.sql
fi
