#!/usr/bin/env bash
# Starts the hosts the ValvoVex.Net tests talk to, on loopback only, each once:
#   c-icap (Debian c-icap, echo service) on 127.0.0.1:1344,
#   an SMTP sink (python3's smtpd DebuggingServer) on 127.0.0.1:2525, printing mail to $D/smtp.log,
#   rsyslogd (Debian rsyslog, own config and pid file) on UDP 127.0.0.1:5514, writing to $D/syslog.log,
#   and a second one (rsyslog-openssl, self-signed certificate) on TLS 127.0.0.1:16514, writing to $D/syslog-tls.log.
set -u
D=/tmp/valvovex-net-tests
mkdir -p "$D"
listening() { ss -lntu 2>/dev/null | grep -q "127.0.0.1:$1 "; }

if ! listening 1344; then
  cat > "$D/c-icap.conf" <<CONF
PidFile $D/c-icap.pid
CommandsSocket $D/c-icap.ctl
Port 127.0.0.1:1344
User nobody
Group nogroup
StartServers 1
MaxServers 2
ThreadsPerChild 4
TmpDir /tmp
ModulesDir /usr/lib/x86_64-linux-gnu/c_icap
ServicesDir /usr/lib/x86_64-linux-gnu/c_icap
TemplateDir /usr/share/c_icap/templates/
LoadMagicFile /etc/c-icap/c-icap.magic
ServerLog $D/c-icap-server.log
AccessLog $D/c-icap-access.log
Service echo srv_echo.so
CONF
  chmod 777 "$D"
  c-icap -f "$D/c-icap.conf"
fi

if ! listening 2525; then
  nohup /usr/bin/python3 -u -W ignore -m smtpd -n -c DebuggingServer 127.0.0.1:2525 > "$D/smtp.log" 2>&1 &
fi

if ! listening 5514; then
  cat > "$D/rsyslog.conf" <<CONF
module(load="imudp")
input(type="imudp" address="127.0.0.1" port="5514" ruleset="tests")
ruleset(name="tests") { action(type="omfile" file="$D/syslog.log") }
CONF
  rsyslogd -f "$D/rsyslog.conf" -i "$D/rsyslog.pid"
fi

if ! listening 16514; then
  if [ ! -f "$D/syslog-tls.crt" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=127.0.0.1" \
      -keyout "$D/syslog-tls.key" -out "$D/syslog-tls.crt" >/dev/null 2>&1
  fi
  cat > "$D/rsyslog-tls.conf" <<CONF
global(DefaultNetstreamDriver="ossl" DefaultNetstreamDriverCAFile="$D/syslog-tls.crt"
       DefaultNetstreamDriverCertFile="$D/syslog-tls.crt" DefaultNetstreamDriverKeyFile="$D/syslog-tls.key")
module(load="imtcp" StreamDriver.Name="ossl" StreamDriver.Mode="1" StreamDriver.AuthMode="anon")
input(type="imtcp" address="127.0.0.1" port="16514" ruleset="tls")
ruleset(name="tls") { action(type="omfile" file="$D/syslog-tls.log") }
CONF
  rsyslogd -f "$D/rsyslog-tls.conf" -i "$D/rsyslog-tls.pid"
fi

for port in 1344 2525 5514 16514; do
  for i in $(seq 1 50); do listening $port && break; sleep 0.1; done
done
