#!/usr/bin/env bash
# For 004 ConsistencyRepair tests (idempotent, as root): MariaDB and user vvdmz from
# ../ValvoVex.DMZ.ClassLib.Tests/setup.sh, a database vvdmz_cr004 of its own, and an X display for
# the form (Xvfb :14).
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvdmz_cr004;
GRANT ALL PRIVILEGES ON vvdmz_cr004.* TO 'vvdmz'@'localhost';
FLUSH PRIVILEGES;
SQL
if ! pgrep -f "^Xvfb :14 " >/dev/null; then
  rm -f /tmp/.X11-unix/X14 /tmp/.X14-lock
  nohup Xvfb :14 -screen 0 1024x768x24 >/dev/null 2>&1 &
  for i in $(seq 1 20); do [ -e /tmp/.X11-unix/X14 ] && break; sleep 0.5; done
fi
