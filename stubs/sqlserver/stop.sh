#!/usr/bin/env bash
# Stops what stubs/sqlserver/start.sh started (the plain SQL Server stand-in and its Kerberos KDC), by pid.
here="$(cd "$(dirname "$0")" && pwd)"; run="$(cd "$here/../.." && pwd)/.run"
for f in "$run/sqlserver.pid" "$run/krb5/kdc.pid"; do
  [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null; rm -f "$f"
done
exit 0
