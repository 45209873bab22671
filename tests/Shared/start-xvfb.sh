#!/usr/bin/env bash
# Shared by the test projects' setup.sh (bash "$(dirname "$0")/../Shared/start-xvfb.sh <display number>"):
# starts an X display (Xvfb) for the forms unless one runs there already, and waits for its socket.
set -euo pipefail
n="$1"
if ! pgrep -f "^Xvfb :$n " >/dev/null; then
  rm -f /tmp/.X11-unix/X$n /tmp/.X$n-lock
  nohup Xvfb :$n -screen 0 1024x768x24 >/dev/null 2>&1 &
  for i in $(seq 1 20); do [ -e /tmp/.X11-unix/X$n ] && break; sleep 0.5; done
fi
