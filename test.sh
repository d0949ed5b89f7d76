#!/bin/bash
# Builds the program, the stand-ins and the tests, and runs the tests under xvfb-run.
. "$(dirname "$0")/stubs/host.sh" || exit 1
command -v xvfb-run >/dev/null || exit 1
unset DISPLAY WINDOWID
# The pointer waits in a corner, away from the windows (README: Mono's hover timer).
exec xvfb-run -a -s "-screen 0 1600x1000x24 -noreset" \
    sh -c 'xdotool mousemove 1599 999 && exec dotnet test "$@"' sh "$root/tests/MSMURS.Tests.vbproj" "$@"
