#!/usr/bin/env bash
# Server for 005's handler tests (idempotent, as root): the ClassLib tests' setup starts MariaDB and
# writes the registry settings; here the database vvdmz_apptest (DSN vvdmz_apptest) gets its tables
# from 043 CreateTables (inittables on a fresh database).
set -euo pipefail
HERE="$(cd "$(dirname "$0")" && pwd)"
bash "$HERE/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
NONWEB="${VVDMZ_NONWEB:-/var/lib/vvdmz}"
mysql -u root <<'SQL'
GRANT ALL PRIVILEGES ON vvdmz_apptest.* TO 'vvdmz'@'localhost';
FLUSH PRIVILEGES;
SQL
csharp -e "
var odbc = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\ODBC\\ODBC.INI\\vvdmz_apptest\");
odbc.SetValue(\"Server\", \"localhost\"); odbc.SetValue(\"Database\", \"vvdmz_apptest\"); odbc.SetValue(\"UID\", \"vvdmz\");
" >/dev/null
CT="$HERE/../../043_CreateTables/src/bin/Debug/CreateTables.exe"
if [ -f "$CT" ]; then
  cd "$(dirname "$CT")"
  # The tests start from a database made from the current schema each time (it is theirs alone).
  mysql -u root -e "DROP DATABASE IF EXISTS vvdmz_apptest; CREATE DATABASE vvdmz_apptest"
  MONO_IOMAP=all mono CreateTables.exe "$NONWEB" vvdmz_apptest MySQL "Adm1nPass" "" "$NONWEB/wwwroot" inittables admin >/dev/null 2>&1 || true
fi
# Organization keys live in the machine's registry under their organization ID, which other test
# databases use too: the organizations the tests add here are numbered from 50001.
mysql -u root vvdmz_apptest -e "INSERT IGNORE INTO institutions (ID, Name) VALUES (50000, 'apptest numbering')"
