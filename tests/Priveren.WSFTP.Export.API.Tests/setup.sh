#!/usr/bin/env bash
# The source FTP server the export reads (idempotent, as root): MariaDB and the server settings from
# 072's setup (ValvoVex.DMZ.ClassLib.Tests/setup.sh), the right to create the databases wsftp_export_*
# that hold the source server's tables (each test run makes its own) and the source server's version
# in the registry.
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
mysql -u root <<'SQL'
GRANT ALL PRIVILEGES ON `wsftp\_export\_%`.* TO 'vvdmz'@'localhost';
FLUSH PRIVILEGES;
SQL
csharp -e '
Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\WOW6432Node\Priveren\iFtpSvc").SetValue("Version", "7.7.0.0");
' >/dev/null
