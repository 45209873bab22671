#!/usr/bin/env bash
# Azurite answering for the test account's host name (see ../ValvoVex.DMZ.Core.Tests/azurite.sh).
set -euo pipefail
bash "$(dirname "$0")/../ValvoVex.DMZ.Core.Tests/azurite.sh"
