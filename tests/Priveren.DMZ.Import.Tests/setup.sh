#!/usr/bin/env bash
# The Transfer server the import writes to: MariaDB database vvdmz with its tables, the registry
# settings and the file store, from 072's setup (idempotent, as root).
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.ClassLib.Tests/setup.sh"
