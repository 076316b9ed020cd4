#!/bin/sh
# Stand-in for Optima's SQL Server: starts (or finds running) a private PostgreSQL cluster on
# 127.0.0.1:5433 and creates Optima's databases from optima.sql once.
set -e
D=/tmp/optima-pg
B=$(ls -d /usr/lib/postgresql/*/bin | tail -n 1)
P="runuser -u postgres --"
if ! $P $B/pg_isready -q -h 127.0.0.1 -p 5433; then
  [ -d $D ] || { mkdir -p $D && chown postgres $D && $P $B/initdb -E UTF8 --locale=C -A trust -U postgres -D $D >/dev/null; }
  $P $B/pg_ctl -s -w -D $D -l $D/log -o "-h 127.0.0.1 -p 5433 -k /tmp" start
fi
$P psql -h 127.0.0.1 -p 5433 -U postgres -lqt | grep -q CDN_Druga_Firma ||
  $P psql -q -h 127.0.0.1 -p 5433 -U postgres -v ON_ERROR_STOP=1 < "$(dirname "$0")/optima.sql"
