#!/bin/bash
# Start the SQL Server stand-in: a PostgreSQL cluster on loopback plus the TDS server
# in front of it. Idempotent: running it again reloads builtins + schema and restarts
# the TDS server.
set -e
HERE="$(cd "$(dirname "$0")" && pwd)"
ROOT="$(cd "$HERE/../.." && pwd)"
. "$(dirname "$0")/../../settings.env"

PGBIN=/usr/lib/postgresql/15/bin
PGDATA="$RUN_DIR/pg"
SOCK="$RUN_DIR/pgsock"
mkdir -p "$RUN_DIR" "$SOCK"
chown postgres "$SOCK"
asPg() { runuser -u postgres -- "$@"; }

if [ ! -f "$PGDATA/PG_VERSION" ]; then
  mkdir -p "$PGDATA"; chown postgres "$PGDATA"
  asPg "$PGBIN/initdb" -D "$PGDATA" -U postgres --auth=trust -E UTF8 --locale=C.UTF-8 >/dev/null
fi
touch "$RUN_DIR/pg.log"; chown postgres "$RUN_DIR/pg.log"
if ! asPg "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null 2>&1; then
  asPg "$PGBIN/pg_ctl" -D "$PGDATA" -w -l "$RUN_DIR/pg.log" \
    -o "-c listen_addresses=127.0.0.1 -p $PG_PORT -k $SOCK" start >/dev/null
fi

PSQL=("$PGBIN/psql" -q -X -h 127.0.0.1 -p "$PG_PORT" -U postgres -v ON_ERROR_STOP=1)
if ! "${PSQL[@]}" -d postgres -tAc "select 1 from pg_database where datname='esfa'" | grep -q 1; then
  "${PSQL[@]}" -d postgres -c "CREATE DATABASE esfa"
fi
# Reload: drop schema dbo (and any other schema the product's schema file made, e.g. fel;
# "public" is left alone), then builtins, then the product schema.
"${PSQL[@]}" -d esfa -c "SET client_min_messages = warning; DO \$\$ DECLARE s text; BEGIN
  FOR s IN SELECT nspname FROM pg_namespace WHERE nspname NOT IN ('public', 'information_schema')
            AND nspname NOT LIKE 'pg\\_%' LOOP EXECUTE format('DROP SCHEMA %I CASCADE', s); END LOOP; END \$\$"
"${PSQL[@]}" -d esfa -f "$HERE/builtins.sql"
SCHEMA_OK=1
"${PSQL[@]}" -d esfa -f "$ROOT/db/schema.sql" >"$RUN_DIR/schema-load.log" 2>&1 || SCHEMA_OK=0
grep -v NOTICE "$RUN_DIR/schema-load.log" || true

# Build and (re)start the TDS server.
"$HERE/stop.sh" tds-only
dotnet build -c Release -nologo -v q "$HERE/TdsServer.csproj" -o "$RUN_DIR/tdsbin" >"$RUN_DIR/tds-build.log" 2>&1 \
  || { cat "$RUN_DIR/tds-build.log"; exit 1; }
export TDS_PORT PG_PORT
export TDS_SCHEMA_FILE="$ROOT/db/schema.sql"
nohup dotnet "$RUN_DIR/tdsbin/TdsServer.dll" >>"$RUN_DIR/tds.log" 2>&1 &
echo $! >"$RUN_DIR/tds.pid"
for i in $(seq 1 100); do
  if (exec 3<>/dev/tcp/127.0.0.1/$TDS_PORT) 2>/dev/null; then
    echo "TDS stand-in up on 127.0.0.1:$TDS_PORT (PostgreSQL on $PG_PORT)"
    [ "$SCHEMA_OK" = 1 ] || { echo "WARNING: db/schema.sql failed to load completely (see the error above)"; exit 1; }
    exit 0
  fi
  kill -0 "$(cat "$RUN_DIR/tds.pid")" 2>/dev/null || { echo "TDS server died; see $RUN_DIR/tds.log"; tail -20 "$RUN_DIR/tds.log"; exit 1; }
  sleep 0.2
done
echo "TDS server did not answer on $TDS_PORT"; exit 1
