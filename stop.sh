#!/bin/bash
# Ends the sites that start.sh started (nginx and each fastcgi-mono-server4), by their PIDs, and
# waits until they are gone so that their ports are free again.
RUN=${BXCMS_RUN:-/tmp/bxcms}
for f in "$RUN"/*.pid; do
  [ -f "$f" ] || continue
  pid=$(cat "$f")
  kill "$pid" 2>/dev/null
  for i in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
  kill -9 "$pid" 2>/dev/null
  rm -f "$f"
done
exit 0
