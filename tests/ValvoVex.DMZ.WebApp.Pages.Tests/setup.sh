#!/usr/bin/env bash
# Server for the tests of the site's other pages (idempotent, as root): the ClassLib tests' setup starts
# MariaDB, writes the registry settings (DSN vvdmz) and makes the server database vvdmz with 043;
# then the pages' XSL templates (068's src/templates) go to the templates folder of the web root.
set -euo pipefail
HERE="$(cd "$(dirname "$0")" && pwd)"
bash "$HERE/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
NONWEB="${VVDMZ_NONWEB:-/var/lib/vvdmz}"
mkdir -p "$NONWEB/wwwroot/templates"
cp "$HERE/../../068_ValvoVexDMZWebApp/src/templates/"*.xsl "$NONWEB/wwwroot/templates/"
