#!/usr/bin/env bash
# Starts MariaDB (if not already running) and creates what the 037/071/050 tests need:
# databases vvdb_test, vvdb_check and vvdb_check6, and a user 'vvdbtest'@'localhost' with an empty password.
set -euo pipefail
bash "$(dirname "$0")/../Shared/start-mariadb.sh"
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvdb_test;
CREATE DATABASE IF NOT EXISTS vvdb_check;
CREATE DATABASE IF NOT EXISTS vvdb_check6;
CREATE USER IF NOT EXISTS 'vvdbtest'@'localhost' IDENTIFIED BY '';
GRANT ALL PRIVILEGES ON vvdb_test.* TO 'vvdbtest'@'localhost';
GRANT ALL PRIVILEGES ON vvdb_check.* TO 'vvdbtest'@'localhost';
GRANT ALL PRIVILEGES ON vvdb_check6.* TO 'vvdbtest'@'localhost';
FLUSH PRIVILEGES;
SQL
