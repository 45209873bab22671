#!/usr/bin/env bash
# For the 054 HA service tests (as root, idempotently):
#  - a private MariaDB server of its own (datadir /tmp/vvhatest/db, 127.0.0.1:3317), so that the
#    test can stop and start it without touching the MariaDB the other tests use; database vvha
#    and user 'vvha'@'localhost' with an empty password;
#  - an SMTP sink (python3's smtpd DebuggingServer) on 127.0.0.1:2527 printing mail to
#    /tmp/vvhatest/smtp.log.
# The test starts the private server again itself (the same command line, kept in start-db.sh).
set -euo pipefail
D=/tmp/vvhatest
mkdir -p "$D/run" && chown mysql:mysql "$D/run"
if [ ! -d "$D/db/mysql" ]; then
  mkdir -p "$D/db" && chown mysql:mysql "$D/db"
  mariadb-install-db --user=mysql --datadir="$D/db" --auth-root-authentication-method=socket >/dev/null
fi
cat >"$D/start-db.sh" <<SH
#!/usr/bin/env bash
# Starts the private MariaDB of the HA tests in the background, unless it is running.
mysqladmin --socket=$D/run/mysqld.sock ping >/dev/null 2>&1 && exit 0
nohup /usr/sbin/mariadbd --no-defaults --user=mysql --datadir=$D/db --bind-address=127.0.0.1 --port=3317 \
  --socket=$D/run/mysqld.sock --pid-file=$D/run/mysqld.pid --skip-log-bin >>$D/mysqld.log 2>&1 &
for i in \$(seq 1 60); do
  mysqladmin --socket=$D/run/mysqld.sock ping >/dev/null 2>&1 && exit 0
  sleep 0.5
done
echo "private MariaDB did not start on 127.0.0.1:3317" >&2
exit 1
SH
chmod 755 "$D/start-db.sh"
bash "$D/start-db.sh"
mysql --socket="$D/run/mysqld.sock" -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvha;
CREATE USER IF NOT EXISTS 'vvha'@'localhost' IDENTIFIED BY '';
GRANT ALL PRIVILEGES ON vvha.* TO 'vvha'@'localhost';
FLUSH PRIVILEGES;
SQL
if ! ss -lnt 2>/dev/null | grep -q "127.0.0.1:2527 "; then
  nohup /usr/bin/python3 -u -W ignore -m smtpd -n -c DebuggingServer 127.0.0.1:2527 >>"$D/smtp.log" 2>&1 &
  for i in $(seq 1 20); do
    ss -lnt 2>/dev/null | grep -q "127.0.0.1:2527 " && exit 0
    sleep 0.5
  done
  echo "SMTP sink did not start on 127.0.0.1:2527" >&2
  exit 1
fi
