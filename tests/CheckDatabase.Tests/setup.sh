#!/usr/bin/env bash
# For 007 CheckDatabase tests (idempotent, as root): MariaDB and user vvdmz from
# ../ValvoVex.DMZ.ClassLib.Tests/setup.sh, and a database vvdmz_chk007 of its own.
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvdmz_chk007;
GRANT ALL PRIVILEGES ON vvdmz_chk007.* TO 'vvdmz'@'localhost';
FLUSH PRIVILEGES;
SQL
