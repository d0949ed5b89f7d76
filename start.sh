#!/bin/bash
# Starts the program in an xterm (on an Xvfb when no DISPLAY is set), its arguments handed on.
. "$(dirname "$0")/stubs/host.sh" || exit 1
if [ -z "$DISPLAY" ]; then
    export DISPLAY=:42
    Xvfb :42 -screen 0 1600x1000x24 -noreset >/dev/null 2>&1 &
    sleep 1
    xdotool mousemove 1599 999
fi
exec xterm -geometry 160x50 -e mono "$MSMU_RS" "$@"
