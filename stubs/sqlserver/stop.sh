#!/usr/bin/env bash
# Stops what stubs/sqlserver/start.sh started (the plain SQL Server stand-in and its Kerberos KDC), by pid.
here="$(cd "$(dirname "$0")" && pwd)"; run="$(cd "$here/../.." && pwd)/.run"
for f in "$run/sqlserver.pid" "$run/krb5/kdc.pid"; do
  [ -f "$f" ] || continue
  pid="$(cat "$f")"; kill "$pid" 2>/dev/null
  for _ in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
  rm -f "$f"
done
exit 0
