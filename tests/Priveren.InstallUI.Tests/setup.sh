#!/usr/bin/env bash
# An X display for the dialogs (Xvfb on :41, idempotent).
set -euo pipefail
bash "$(dirname "$0")/../Shared/start-xvfb.sh" 41
