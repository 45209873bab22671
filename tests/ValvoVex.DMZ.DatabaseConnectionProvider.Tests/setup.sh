#!/usr/bin/env bash
# Starts MariaDB (if not already running) and creates what the 033 plug-in test needs:
# database vvdmzprov_test and a user 'vvdmzprov'@'localhost' with an empty password.
set -euo pipefail
bash "$(dirname "$0")/../Shared/start-mariadb.sh"
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvdmzprov_test;
CREATE USER IF NOT EXISTS 'vvdmzprov'@'localhost' IDENTIFIED BY '';
GRANT ALL PRIVILEGES ON vvdmzprov_test.* TO 'vvdmzprov'@'localhost';
FLUSH PRIVILEGES;
SQL
