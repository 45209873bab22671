#!/usr/bin/env bash
# For the 012 tests: the gateway stand-in of the 048 tests (keys, user and sshd config in
# /tmp/vvgatewaytest; the tests start their own one-connection sshd on 22222 from that config), and
# an SMTP sink (python3's smtpd DebuggingServer) on 127.0.0.1:2526 printing mail to
# /tmp/vvgatewaytest/smtp.log. Idempotent.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
bash "$here/../ValvoVex.Net.Ssh.GatewayTunnel.Tests/setup.sh"
D=/tmp/vvgatewaytest
if ! ss -lnt 2>/dev/null | grep -q "127.0.0.1:2526 "; then
  nohup /usr/bin/python3 -u -W ignore -m smtpd -n -c DebuggingServer 127.0.0.1:2526 >>"$D/smtp.log" 2>&1 &
  for i in $(seq 1 20); do
    ss -lnt 2>/dev/null | grep -q "127.0.0.1:2526 " && exit 0
    sleep 0.5
  done
  echo "SMTP sink did not start on 127.0.0.1:2526" >&2
  exit 1
fi
