#!/usr/bin/env bash
# For 035 MyToMS tests (idempotent, as root): MariaDB with the server database vvdmz and its user
# vvdmz, from ../ValvoVex.DMZ.ClassLib.Tests/setup.sh. No SQL Server runs here.
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
