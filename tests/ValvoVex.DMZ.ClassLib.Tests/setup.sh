#!/usr/bin/env bash
# Sets up a server for the programs (idempotent, as root): starts MariaDB, creates the databases
# vvdmz (the server's), vvdmz_test (043's tests) and vvdmz_libtest (072's tests), a user 'vvdmz'@'localhost' with an empty
# password, the file store folder, and the registry settings the programs read (Mono's registry:
# HKLM\SOFTWARE\Standard Networks\siLock and the ODBC DSNs vvdmz, vvdmz_test, vvdmz_libtest).
# Then, once 043 is built, the server database vvdmz gets its tables from 043 CreateTables (inittables).
set -euo pipefail
NONWEB="${VVDMZ_NONWEB:-/var/lib/vvdmz}"
bash "$(dirname "$0")/../Shared/start-mariadb.sh"
# The programs' SQL names tables in mixed case (Institutions, Folders ...) as MySQL on Windows
# accepts; MariaDB here must compare table names without case the same way.
if [ "$(mysql -u root -N -e 'SELECT @@lower_case_table_names')" != "1" ]; then
  printf '[mysqld]\nlower_case_table_names=1\n' > /etc/mysql/mariadb.conf.d/60-valvovex.cnf
  service mariadb restart >/dev/null 2>&1 || true
  for i in $(seq 1 30); do
    mysqladmin ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS vvdmz;
CREATE DATABASE IF NOT EXISTS vvdmz_test;
CREATE DATABASE IF NOT EXISTS vvdmz_libtest;
CREATE DATABASE IF NOT EXISTS vvdmz_remote;
CREATE USER IF NOT EXISTS 'vvdmz'@'localhost' IDENTIFIED BY '';
GRANT ALL PRIVILEGES ON vvdmz.* TO 'vvdmz'@'localhost';
GRANT ALL PRIVILEGES ON vvdmz_test.* TO 'vvdmz'@'localhost';
GRANT ALL PRIVILEGES ON vvdmz_libtest.* TO 'vvdmz'@'localhost';
-- A second server's log database for 017 ArchiveLog -remote... (its user needs a password there).
CREATE USER IF NOT EXISTS 'vvdmzremote'@'localhost' IDENTIFIED BY 'remotepw';
GRANT ALL PRIVILEGES ON vvdmz_remote.* TO 'vvdmzremote'@'localhost';
GRANT ALL PRIVILEGES ON vvdmz_remote.* TO 'vvdmz'@'localhost';
FLUSH PRIVILEGES;
SQL
mkdir -p "$NONWEB/Files/Checkpoints" "$NONWEB/Files/AS2MDN" "$NONWEB/Files/PkgTemp" "$NONWEB/Logs" "$NONWEB/InstallScripts" "$NONWEB/Scheduler" "$NONWEB/wwwroot/images/InstLogos"
# MySQLDir: a folder of its own whose bin/ holds the MySQL client programs 038 and 029 run from it
# (not /usr, whose /usr/bin/X11 -> . never ends 009 SysStat's folder size count).
mkdir -p "$NONWEB/MySQL/bin"
ln -sf /usr/bin/mysql /usr/bin/mysqldump "$NONWEB/MySQL/bin/"
# and data/, the server's data folder, as in a MySQL install folder (009 SysStat counts MySQLDir as the database's size).
ln -sfn "$(mysql -u root -N -e 'SELECT @@datadir')" "$NONWEB/MySQL/data"
# The blank logo that 043 and the logos reset copy in place of an organization's logo.
cp "$(dirname "$0")/../../068_ValvoVexDMZWebApp/src/images/null.gif" "$NONWEB/wwwroot/images/"
# The message catalogue 072 SILI11N reads: <NonWeb>/Languages/<lang>.txt.
mkdir -p "$NONWEB/Languages"
cp "$(dirname "$0")/../../072_ValvoVexDMZClassLib/src/Languages/en.txt" "$NONWEB/Languages/"
# The XSL views of the site's pages, the tasks' mails and the reports (068's src/templates): <WebBaseDir>/templates.
mkdir -p "$NONWEB/wwwroot/templates"
cp "$(dirname "$0")/../../068_ValvoVexDMZWebApp/src/templates/"*.xsl "$NONWEB/wwwroot/templates/"
# Registry values are written through Mono's own registry API (the programs read them the same way).
# siLock\Institutions is the organization list the installer keeps (044 makes its per-organization counters from it).
csharp -e "
var sil = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Standard Networks\\siLock\");
sil.SetValue(\"DSN\", \"vvdmz\");
sil.SetValue(\"DBEngine\", \"MySQL\");
sil.SetValue(\"MySQLValvovexPW\", \"\");
if (sil.GetValue(\"MySQLDir\") == null || (string)sil.GetValue(\"MySQLDir\") == \"/usr\") sil.SetValue(\"MySQLDir\", \"$NONWEB/MySQL\");
sil.SetValue(\"NonWebBaseDir\", \"$NONWEB\");
if (sil.GetValue(\"WebBaseDir\") == null) sil.SetValue(\"WebBaseDir\", \"$NONWEB/wwwroot\");
if (sil.GetValue(\"EmailAddrForErrors\") == null) sil.SetValue(\"EmailAddrForErrors\", \"\");
if (sil.GetValue(\"EmailAddrAutomation\") == null) sil.SetValue(\"EmailAddrAutomation\", \"automation@localhost\");
sil.SetValue(\"EmailServer\", \"localhost\");
sil.SetValue(\"EmailServerPort\", 2599, Microsoft.Win32.RegistryValueKind.DWord);
sil.CreateSubKey(\"MySQL\").SetValue(\"Server\", \"localhost\");
sil.CreateSubKey(\"Institutions\");
foreach (var db in new[] { \"vvdmz\", \"vvdmz_test\", \"vvdmz_libtest\" }) {
  var odbc = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\ODBC\\ODBC.INI\\\" + db);
  odbc.SetValue(\"Server\", \"localhost\"); odbc.SetValue(\"Database\", db); odbc.SetValue(\"UID\", \"vvdmz\"); odbc.SetValue(\"PWD\", \"\");
}
" >/dev/null
# SMTP sink on localhost:2599 (the registry's EmailServer/EmailServerPort); mail lands in $NONWEB-mail.
if ! (exec 3<>/dev/tcp/127.0.0.1/2599) 2>/dev/null; then
  nohup python3 "$(dirname "$0")/smtpsink.py" 2599 "$NONWEB-mail" >/dev/null 2>&1 &
  sleep 1
fi
# Create the server's tables with 043: inittables when the database is empty (without a licence it
# stops at the sysadmin password, after the tables, org 0, file types and schemes), then noinittables,
# which records the conversions and brings an existing database up to the current schema.
CT="$(cd "$(dirname "$0")/../.." && pwd)/043_CreateTables/src/bin/Debug/CreateTables.exe"
if [ -f "$CT" ]; then
  cd "$(dirname "$CT")"
  if [ "$(mysql -u root -N -e "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema='vvdmz'")" = "0" ]; then
    MONO_IOMAP=all mono CreateTables.exe "$NONWEB" vvdmz MySQL "Adm1nPass" "" "$NONWEB/wwwroot" inittables admin >/dev/null 2>&1 || true
  fi
  MONO_IOMAP=all mono CreateTables.exe "$NONWEB" vvdmz MySQL "Adm1nPass" "" "$NONWEB/wwwroot" noinittables admin >/dev/null 2>&1 || true
fi
