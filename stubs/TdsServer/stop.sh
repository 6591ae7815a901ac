#!/bin/bash
# Stop the TDS stand-in and (unless called with "tds-only") its PostgreSQL cluster.
. "$(dirname "$0")/../../settings.env"
PIDF="$RUN_DIR/tds.pid"
if [ -f "$PIDF" ]; then
  PID="$(cat "$PIDF")"
  if kill -0 "$PID" 2>/dev/null; then
    kill "$PID"
    for i in $(seq 1 50); do kill -0 "$PID" 2>/dev/null || break; sleep 0.1; done
    kill -9 "$PID" 2>/dev/null || true
  fi
  rm -f "$PIDF"
fi
if [ "$1" != "tds-only" ] && [ -f "$RUN_DIR/pg/PG_VERSION" ]; then
  runuser -u postgres -- /usr/lib/postgresql/15/bin/pg_ctl -D "$RUN_DIR/pg" -w stop -m fast >/dev/null 2>&1 || true
fi
exit 0
