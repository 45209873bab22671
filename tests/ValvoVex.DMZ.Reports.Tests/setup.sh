#!/usr/bin/env bash
# Starts MariaDB (if not already running) and creates what the 030 report tests need:
# database vvreports_test and a user 'vvreports'@'localhost' with an empty password.
set -euo pipefail
if ! mysqladmin ping >/dev/null 2>&1; then
  service mariadb start >/dev/null 2>&1 || true
  for i in $(seq 1 30); do
    mysqladmin ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mysqladmin ping >/dev/null
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvreports_test;
CREATE USER IF NOT EXISTS 'vvreports'@'localhost' IDENTIFIED BY '';
GRANT ALL PRIVILEGES ON vvreports_test.* TO 'vvreports'@'localhost';
FLUSH PRIVILEGES;
SQL
