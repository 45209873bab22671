#!/usr/bin/env bash
# Starts MariaDB (if not already running) and creates what the 026 DbConn tests need:
# database vvcore_test and a user 'vvcoretest'@'localhost' with an empty password.
set -euo pipefail
bash "$(dirname "$0")/../Shared/start-mariadb.sh"
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvcore_test;
CREATE USER IF NOT EXISTS 'vvcoretest'@'localhost' IDENTIFIED BY '';
GRANT ALL PRIVILEGES ON vvcore_test.* TO 'vvcoretest'@'localhost';
FLUSH PRIVILEGES;
SQL
# Azurite for the Azure Blob file system tests (026, and 032's conversion).
bash "$(dirname "$0")/azurite.sh"
