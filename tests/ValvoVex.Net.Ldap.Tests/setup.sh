#!/usr/bin/env bash
# Starts a private slapd for the 055 tests (idempotent, as root): suffix dc=vvtest,dc=local on
# ldap://127.0.0.1:3899/, admin cn=admin,dc=vvtest,dc=local / secret, entries from directory.ldif.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
D=/var/tmp/vvtest-slapd
if [ -f "$D/slapd.pid" ] && kill -0 "$(cat "$D/slapd.pid")" 2>/dev/null; then
  exit 0
fi
rm -rf "$D"
mkdir -p "$D/db"
cat > "$D/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
modulepath /usr/lib/ldap
moduleload back_mdb
pidfile $D/slapd.pid
database mdb
suffix "dc=vvtest,dc=local"
rootdn "cn=admin,dc=vvtest,dc=local"
rootpw secret
directory $D/db
CONF
slapadd -q -f "$D/slapd.conf" -l "$here/directory.ldif"
slapd -f "$D/slapd.conf" -h "ldap://127.0.0.1:3899/"
for i in $(seq 1 30); do
  ldapsearch -x -H ldap://127.0.0.1:3899/ -b dc=vvtest,dc=local -s base >/dev/null 2>&1 && exit 0
  sleep 1
done
echo "slapd did not start" >&2
exit 1
