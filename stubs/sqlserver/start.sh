#!/usr/bin/env bash
# Starts the plain SQL Server stand-in (not the real thing): a throwaway Kerberos realm on loopback for
# Integrated Security, hosts entries for the names the code uses, and the TDS listener over SQLite.
# Idempotent. Writes <repo>/.run/env.sh (KRB5_CONFIG, KRB5_KDC_PROFILE, KRB5CCNAME) for the back end.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"; repo="$(cd "$here/../.." && pwd)"
run="$repo/.run"; krb="$run/krb5"; mkdir -p "$krb" "$run/sqldata"
realm=BACKEND.TEST; kport=${SQLSTANDIN_KDC_PORT:-48088}; user=${SQLSTANDIN_KRB_USER:-backend}
export KRB5_CONFIG="$krb/krb5.conf" KRB5_KDC_PROFILE="$krb/kdc.conf" KRB5CCNAME="FILE:$krb/ccache"

for h in sqlhost.example server.example; do
  grep -qE "^127\.0\.0\.1[[:space:]].*\b$h\b" /etc/hosts || echo "127.0.0.1 $h" >> /etc/hosts || echo "warning: cannot add $h to /etc/hosts" >&2
done

cat > "$KRB5_CONFIG" <<CONF
[libdefaults]
  default_realm = $realm
  dns_lookup_kdc = false
  dns_lookup_realm = false
  rdns = false
  dns_canonicalize_hostname = false
  udp_preference_limit = 1
[realms]
  $realm = {
    kdc = 127.0.0.1:$kport
  }
[domain_realm]
  localhost = $realm
  .example = $realm
CONF
cat > "$KRB5_KDC_PROFILE" <<CONF
[kdcdefaults]
  kdc_ports = $kport
  kdc_tcp_ports = $kport
[realms]
  $realm = {
    database_name = $krb/principal
    key_stash_file = $krb/stash
    acl_file = $krb/kadm5.acl
  }
[logging]
  kdc = FILE:$krb/kdc.log
CONF
touch "$krb/kadm5.acl"
if [ ! -f "$krb/principal" ]; then
  kdb5_util create -s -P standin-master -r "$realm" >/dev/null
  kadmin.local -q "addprinc -pw standin-pw $user" >/dev/null 2>&1
  for spn in MSSQLSvc/localhost MSSQLSvc/localhost:1433 MSSQLSvc/sqlhost.example:53021 MSSQLSvc/server.example:53021; do
    kadmin.local -q "addprinc -randkey $spn" >/dev/null 2>&1
  done
fi
if ! { [ -f "$krb/kdc.pid" ] && kill -0 "$(cat "$krb/kdc.pid")" 2>/dev/null; }; then
  krb5kdc -P "$krb/kdc.pid"
  sleep 1
fi
echo standin-pw | kinit "$user@$realm" >/dev/null

cat > "$run/env.sh" <<ENV
export KRB5_CONFIG="$KRB5_CONFIG"
export KRB5_KDC_PROFILE="$KRB5_KDC_PROFILE"
export KRB5CCNAME="$KRB5CCNAME"
ENV

pidf="$run/sqlserver.pid"
if [ -f "$pidf" ] && kill -0 "$(cat "$pidf")" 2>/dev/null; then echo "SQL Server stand-in already running (pid $(cat "$pidf"))"; exit 0; fi
dll="$here/bin/Debug/net10.0/SqlServerStandIn.dll"
if [ ! -f "$dll" ] || [ -n "$(find "$here" -name '*.cs' -newer "$dll" -print -quit)" ]; then
  dotnet build "$here/SqlServerStandIn.csproj" -nologo -v q >/dev/null
fi
SQLSTANDIN_ROOT="$repo" SQLSTANDIN_DATA="${SQLSTANDIN_DATA:-$run/sqldata}" nohup dotnet "$dll" >>"$run/sqlserver.log" 2>&1 &
echo $! > "$pidf"
for _ in $(seq 1 60); do
  (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && { echo "SQL Server stand-in listening on 127.0.0.1:1433 and :53021 (log $run/sqlserver.log)"; exit 0; }
  sleep 0.5
done
echo "SQL Server stand-in did not start; see $run/sqlserver.log" >&2; exit 1
