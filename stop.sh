#!/bin/bash
# Stops what start.sh started (PostgreSQL's cluster is left running).
RUN=$(cd "$(dirname "$0")" && pwd)/.run
for f in nginx.pid.start fastcgi.pid sqlserver.pid; do
  [ -f "$RUN/$f" ] && kill "$(cat "$RUN/$f")" 2>/dev/null
  rm -f "$RUN/$f"
done
true
