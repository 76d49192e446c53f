#!/usr/bin/env bash
# Ends every process that start.sh started, by its id.
cd "$(dirname "$0")"
for f in .run/nginx.pid .run/fastcgi.pid; do
  if [ -f "$f" ]; then kill -- -"$(cat "$f")" 2>/dev/null || kill "$(cat "$f")" 2>/dev/null; rm -f "$f"; fi
done
for s in stubs/*/stop.sh; do if [ -f "$s" ]; then bash "$s"; fi; done
exit 0
