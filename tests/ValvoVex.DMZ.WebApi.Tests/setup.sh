#!/usr/bin/env bash
# Server for the REST API tests (idempotent, as root): the ClassLib tests' setup starts MariaDB with
# the database vvdmz (the DSN the API's globals open) and writes the registry settings; each test
# run adds its own organization and administrator there.
set -euo pipefail
HERE="$(cd "$(dirname "$0")" && pwd)"
bash "$HERE/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
