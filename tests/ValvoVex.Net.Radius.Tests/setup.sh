#!/usr/bin/env bash
# Starts freeradius (as root, in the background, idempotently) with what the 036 tests need: a
# virtual server "vvradiustest" on 127.0.0.1:18121 with its own client (127.0.0.1, a test secret)
# and one test user. All of it is one file of freeradius's config, rewritten on each run; the
# server is (re)started only when it is not running or that file changed.
set -euo pipefail
conf=/etc/freeradius/3.0
site=$conf/sites-available/vvradiustest
new=$(mktemp)
cat >"$new" <<'CONF'
# Written by tests/ValvoVex.Net.Radius.Tests/setup.sh: test client and test user for the 036 tests.
clients vvradiustest_clients {
	client vvradiustest {
		ipaddr = 127.0.0.1
		secret = vv-radius-test-secret
	}
}
server vvradiustest {
	listen {
		type = auth
		ipaddr = 127.0.0.1
		port = 18121
		clients = vvradiustest_clients
	}
	authorize {
		if (&User-Name == "vvradiususer") {
			update control {
				&Cleartext-Password := "vv-radius-password"
			}
		}
		pap
	}
	authenticate {
		Auth-Type PAP {
			pap
		}
	}
}
CONF
changed=0
if ! cmp -s "$new" "$site"; then
  install -m 0640 -g freerad "$new" "$site"
  changed=1
fi
rm -f "$new"
ln -sfn ../sites-available/vvradiustest "$conf/sites-enabled/vvradiustest"
pidfile=/run/freeradius/freeradius.pid
if [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; then
  [ "$changed" = 1 ] || exit 0
  pid=$(cat "$pidfile")
  kill "$pid"
  for i in $(seq 1 20); do kill -0 "$pid" 2>/dev/null || break; sleep 0.5; done
fi
mkdir -p /run/freeradius && chown freerad:freerad /run/freeradius
freeradius -C >/dev/null
freeradius
for i in $(seq 1 20); do
  ss -lun 2>/dev/null | grep -q '127.0.0.1:18121' && exit 0
  sleep 0.5
done
echo "freeradius did not start listening on 127.0.0.1:18121" >&2
exit 1
