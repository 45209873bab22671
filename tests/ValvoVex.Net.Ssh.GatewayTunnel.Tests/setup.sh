#!/usr/bin/env bash
# Starts a local OpenSSH server standing in for a gateway host (as root, idempotently) for the 048
# and 012 tests: 127.0.0.1:22221, public-key logon only, user "administrator" (the tunnel user the
# code logs on as), remote forwarding allowed. Keys and config live in /tmp/vvgatewaytest; the
# client key (client_key, PEM) is the one the tests hand to the tunnel code.
set -euo pipefail
dir=/tmp/vvgatewaytest
mkdir -p "$dir" /run/sshd
chmod 755 "$dir"
[ -f "$dir/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$dir/ssh_host_ed25519_key"
[ -f "$dir/client_key" ] || ssh-keygen -q -t rsa -b 2048 -m PEM -N '' -C vvgatewaytest -f "$dir/client_key"
chmod 644 "$dir/client_key"
cp "$dir/client_key.pub" "$dir/authorized_keys"
chmod 644 "$dir/authorized_keys"
if ! id administrator >/dev/null 2>&1; then
  useradd -M -d /nonexistent -s /bin/sh administrator
fi
usermod -p '*' administrator
cat >"$dir/sshd_config" <<CONF
# Written by tests/ValvoVex.Net.Ssh.GatewayTunnel.Tests/setup.sh: a stand-in gateway for the tunnel tests.
ListenAddress 127.0.0.1
HostKey $dir/ssh_host_ed25519_key
AuthorizedKeysFile $dir/authorized_keys
PasswordAuthentication no
KbdInteractiveAuthentication no
PubkeyAuthentication yes
UsePAM no
StrictModes no
AllowUsers administrator
AllowTcpForwarding yes
GatewayPorts no
CONF
pidfile=$dir/sshd.pid
if [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; then
  exit 0
fi
/usr/sbin/sshd -f "$dir/sshd_config" -p 22221 -o PidFile="$pidfile"
for i in $(seq 1 20); do
  ss -ltn 2>/dev/null | grep -q '127.0.0.1:22221' && exit 0
  sleep 0.5
done
echo "sshd did not start listening on 127.0.0.1:22221" >&2
exit 1
