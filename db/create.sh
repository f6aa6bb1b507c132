#!/bin/sh
# Creates the Admin (quasadex_admin) and site (quasadex_site) databases from db/ when they are missing; drops nothing
# but a database it has just created and failed to load.
# Run as the PostgreSQL superuser (e.g. su postgres -c db/create.sh); PG* environment variables pick the server.
set -e
cd "$(dirname "$0")"
for pair in quasadex_admin:admin quasadex_site:customer; do
  name=${pair%%:*} file=${pair#*:}
  if [ -z "$(psql -X -d postgres -Atc "SELECT 1 FROM pg_database WHERE datname = '$name'")" ]; then
    createdb "$name"
    psql -X -q -1 -v ON_ERROR_STOP=1 -d "$name" -f "$file.sql" -f "$file-data.sql" || { dropdb "$name"; exit 1; }
    echo "created $name"
  fi
done
