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
bash "$(dirname "$0")/../Shared/start-xvfb.sh" 45
