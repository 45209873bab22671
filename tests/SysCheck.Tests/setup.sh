#!/usr/bin/env bash
# The set-up server of tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh (MariaDB, registry, SMTP sink on
# 127.0.0.1:2599 storing mail in <NonWebBaseDir>-mail), plus an address for error reports.
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
csharp -e '
var sil = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Standard Networks\siLock");
if (string.IsNullOrEmpty((string)sil.GetValue("EmailAddrForErrors"))) sil.SetValue("EmailAddrForErrors", "errors@localhost");
' >/dev/null
