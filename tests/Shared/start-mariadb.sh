#!/usr/bin/env bash
# Shared by the test projects' setup.sh (bash "$(dirname "$0")/../Shared/start-mariadb.sh"):
# starts MariaDB if it is not already running and waits until it answers.
set -euo pipefail
if ! mysqladmin ping >/dev/null 2>&1; then
  service mariadb start >/dev/null 2>&1 || true
  for i in $(seq 1 30); do
    mysqladmin ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mysqladmin ping >/dev/null
