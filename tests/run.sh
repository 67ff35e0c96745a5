#!/bin/bash
# Builds the library and runs its tests under Mono: installs what the machine lacks, starts the SQL
# Server stand-in, an X display for MsgBox and a loop that closes every box a test's path opens.
set -e
cd "$(dirname "$0")/.."
need=""
for c in mono:mono-complete Xvfb:xvfb xdotool:xdotool; do command -v "${c%%:*}" >/dev/null || need="$need ${c#*:}"; done
if [ -n "$need" ]; then apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null; fi
bash stubs/SqlServer/start.sh
N=99
while [ -e /tmp/.X$N-lock ]; do N=$((N + 1)); done
export DISPLAY=:$N
# Tall, so that the OK button of a box showing a long error stays on the screen.
Xvfb "$DISPLAY" -screen 0 1024x8192x24 >/dev/null 2>&1 &
XVFB=$!
( while sleep 0.3; do
    for w in $(xdotool search --onlyvisible --name '^OK$' 2>/dev/null); do xdotool mousemove --window "$w" 3 3 click 1 2>/dev/null; done
  done ) &
CLOSER=$!
trap 'kill $CLOSER $XVFB 2>/dev/null' EXIT
export MONO_IOMAP=all
dotnet test tests/SentOTFennobex.Tests.vbproj "$@"
