#!/usr/bin/env bash
# Server for the tests of the site's other pages (idempotent, as root): the ClassLib tests' setup starts
# MariaDB, writes the registry settings (DSN vvdmz), puts 068's XSL templates into the web root's templates folder
# and makes the server database vvdmz with 043.
set -euo pipefail
HERE="$(cd "$(dirname "$0")" && pwd)"
bash "$HERE/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
