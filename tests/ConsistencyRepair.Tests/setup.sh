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
bash "$(dirname "$0")/../Shared/start-xvfb.sh" 14
