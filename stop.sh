#!/bin/bash
# Ends the sites that start.sh started (nginx and each fastcgi-mono-server4), by their PIDs.
RUN=${BXCMS_RUN:-/tmp/bxcms}
for f in "$RUN"/*.pid; do
  [ -f "$f" ] || continue
  kill "$(cat "$f")" 2>/dev/null
  rm -f "$f"
done
exit 0
