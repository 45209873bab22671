#!/usr/bin/env bash
# Starts MariaDB (if not already running) and creates what the 030 report tests need:
# database vvreports_test and a user 'vvreports'@'localhost' with an empty password.
set -euo pipefail
bash "$(dirname "$0")/../Shared/start-mariadb.sh"
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvreports_test;
CREATE USER IF NOT EXISTS 'vvreports'@'localhost' IDENTIFIED BY '';
GRANT ALL PRIVILEGES ON vvreports_test.* TO 'vvreports'@'localhost';
FLUSH PRIVILEGES;
SQL
