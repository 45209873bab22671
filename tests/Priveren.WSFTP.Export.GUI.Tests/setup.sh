#!/usr/bin/env bash
# An X display for the wizard (Xvfb on :13, idempotent) and the source server's settings (069's setup).
set -euo pipefail
bash "$(dirname "$0")/../Priveren.WSFTP.Export.API.Tests/setup.sh"
if ! pgrep -f "^Xvfb :13 " >/dev/null; then
  rm -f /tmp/.X11-unix/X13 /tmp/.X13-lock
  nohup Xvfb :13 -screen 0 1024x768x24 >/dev/null 2>&1 &
  for i in $(seq 1 20); do [ -e /tmp/.X11-unix/X13 ] && break; sleep 0.5; done
fi
