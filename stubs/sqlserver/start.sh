#!/usr/bin/env bash
# Starts the SQL Server stand-in (this folder; it stands for Microsoft SQL Server and its Browser)
# and sets up what integrated security needs on this machine: a Kerberos realm (Debian's krb5-kdc
# and krb5-admin-server), the MSSQLSvc principals for the port and instances served, and a ticket
# for the caller. Needs root for the realm (once).
#
#   start.sh [PORT [INSTANCE...]]     default: 1433 SQLEXPRESS (the browser answers on UDP 1434)
#
# SQLSTANDIN_DATA: folder of the databases (default /tmp/sqlstandin/PORT). SQLSTANDIN_ROOT: the
# folder that the clients run in, where Windows paths of BACKUP/RESTORE land (default: here).
# SQLSTANDIN_BROWSER_PORT: 0 for no browser (default 1434).
# Prints "pid N" for a stand-in it started (stop it with kill N), or "running" when the port
# already answers; then the client's environment.
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${1:-1433}
if [ $# -gt 1 ]; then instances=("${@:2}"); elif [ $# -eq 0 ]; then instances=(SQLEXPRESS); else instances=(); fi
data=${SQLSTANDIN_DATA:-/tmp/sqlstandin/$port}
root=${SQLSTANDIN_ROOT:-$PWD}
realm=STANDIN.LOCAL
exec 9>/tmp/sqlstandin.lock   # one start at a time (test projects run side by side)
flock 9

# Kerberos: realm, KDC, service principals, the caller's ticket.
if ! grep -q "$realm" /etc/krb5.conf 2>/dev/null; then
  cat > /etc/krb5.conf <<EOF
[libdefaults]
  default_realm = $realm
  dns_lookup_kdc = false
  dns_lookup_realm = false
  rdns = false
  dns_canonicalize_hostname = false
[realms]
  $realm = {
    kdc = 127.0.0.1
    admin_server = 127.0.0.1
  }
EOF
fi
[ -e /var/lib/krb5kdc/principal ] || kdb5_util create -s -r "$realm" -P "standin-$RANDOM$RANDOM" >/dev/null
if ! (echo > /dev/tcp/127.0.0.1/88) 2>/dev/null; then
  krb5kdc 9>&-
  for _ in $(seq 50); do (echo > /dev/tcp/127.0.0.1/88) 2>/dev/null && break; sleep 0.1; done
fi
user=$(id -un)
for name in "$user" $(for h in $(hostname) $(hostname -f 2>/dev/null) localhost; do for s in "$port" "${instances[@]}"; do echo "MSSQLSvc/$h:$s"; echo "MSSQLSvc/$h:${s,,}"; done; done | sort -u); do
  kadmin.local -q "getprinc $name" 2>/dev/null | grep -q "^Principal:" || kadmin.local -q "addprinc -randkey $name" >/dev/null 2>&1
done
if ! klist -s 2>/dev/null; then
  kadmin.local -q "ktadd -k /tmp/sqlstandin-$user.keytab $user" >/dev/null 2>&1
  kinit -k -t "/tmp/sqlstandin-$user.keytab" "$user"
fi

# The stand-in itself.
if (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
  echo "running"
else
  exe=$(ls -t "$here"/bin/*/net48/SqlServerStandIn.exe 2>/dev/null | head -1)
  if [ -z "$exe" ]; then
    dotnet build "$here/SqlServerStandIn.csproj" >/dev/null 9>&-
    exe=$(ls -t "$here"/bin/*/net48/SqlServerStandIn.exe | head -1)
  fi
  args=(--port "$port" --data "$data" --root "$root")
  for i in "${instances[@]}"; do args+=(--instance "$i"); done
  args+=(--browser-port "${SQLSTANDIN_BROWSER_PORT:-1434}")
  mkdir -p "$data"
  nohup mono "$exe" "${args[@]}" >"$data.log" 2>&1 9>&- &
  pid=$!
  for _ in $(seq 50); do (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
  echo "pid $pid"
fi
echo "export MONO_IOMAP=all   # run the clients in $root"
