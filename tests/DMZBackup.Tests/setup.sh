#!/usr/bin/env bash
# For 038 DMZBackup / 029 DMZRestore tests (idempotent, as root): the server set-up of
# ../ValvoVex.DMZ.ClassLib.Tests/setup.sh (MariaDB, the server database vvdmz with its tables), then a
# database vvdmz_bkp of its own for the backup/restore round trip, with the server's tables (no rows).
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvdmz_bkp;
GRANT ALL PRIVILEGES ON vvdmz_bkp.* TO 'vvdmz'@'localhost';
FLUSH PRIVILEGES;
SQL
if [ "$(mysql -u root -N -e "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema='vvdmz_bkp'")" = "0" ]; then
  mysqldump -u root --no-data vvdmz | mysql -u root vvdmz_bkp
fi
