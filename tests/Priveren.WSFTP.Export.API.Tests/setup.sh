#!/usr/bin/env bash
# The source FTP server the export reads (idempotent, as root): MariaDB and the server settings from
# 072's setup (ValvoVex.DMZ.ClassLib.Tests/setup.sh), a database wsftp_h13 for the source server's
# tables (the tests create them) and the source server's version in the registry.
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS wsftp_h13;
GRANT ALL PRIVILEGES ON wsftp_h13.* TO 'vvdmz'@'localhost';
FLUSH PRIVILEGES;
SQL
csharp -e '
Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\WOW6432Node\Priveren\iFtpSvc").SetValue("Version", "7.7.0.0");
' >/dev/null
