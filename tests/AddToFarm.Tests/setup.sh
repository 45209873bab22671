#!/usr/bin/env bash
# The web farm that 065 joins (idempotent, as root): MariaDB and the server (database vvdmz and its
# registry settings) from 072's setup (ValvoVex.DMZ.ClassLib.Tests/setup.sh), plus a second database
# vvdmz_farm, the farm's, with the server's tables (empty) and its systemsettings row.
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvdmz_farm;
GRANT ALL PRIVILEGES ON vvdmz_farm.* TO 'vvdmz'@'localhost';
FLUSH PRIVILEGES;
SQL
if [ "$(mysql -u root -N -e "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema='vvdmz_farm'")" = "0" ]; then
  mysqldump -u root --no-data vvdmz | mysql -u root vvdmz_farm
  mysql -u root -e "INSERT INTO vvdmz_farm.systemsettings SELECT * FROM vvdmz.systemsettings WHERE ID = 1"
fi
