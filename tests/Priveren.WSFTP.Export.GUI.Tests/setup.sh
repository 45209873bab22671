#!/usr/bin/env bash
# An X display for the wizard (Xvfb on :13, idempotent) and the source server's settings (069's setup).
set -euo pipefail
bash "$(dirname "$0")/../Priveren.WSFTP.Export.API.Tests/setup.sh"
bash "$(dirname "$0")/../Shared/start-xvfb.sh" 13
