#!/usr/bin/env bash
# The server the configuration tool edits (idempotent, as root): MariaDB and the server's registry
# settings from 072's setup (ValvoVex.DMZ.ClassLib.Tests/setup.sh), a database vvdmz_cfgtool the
# tests point the server at, a MariaDB root password for TCP logins beside root's socket login (the
# tool's connection test signs in as root), and an X display :45 (Xvfb) for the window.
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvdmz_cfgtool;
GRANT ALL PRIVILEGES ON vvdmz_cfgtool.* TO 'vvdmz'@'localhost';
ALTER USER 'root'@'localhost' IDENTIFIED VIA mysql_native_password USING PASSWORD('cfgtool-root') OR unix_socket;
FLUSH PRIVILEGES;
SQL
if ! pgrep -f "^Xvfb :45 " >/dev/null; then
  rm -f /tmp/.X11-unix/X45 /tmp/.X45-lock
  nohup Xvfb :45 -screen 0 1024x768x24 >/dev/null 2>&1 &
  for i in $(seq 1 20); do [ -e /tmp/.X11-unix/X45 ] && break; sleep 0.5; done
fi
