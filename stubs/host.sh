# Sourced by start.sh and the test command: makes this machine the program's Windows host.
# Installs what is missing, builds the program and the stand-ins, serves stubs/updates at
# http://updates.example/ and exports the environment the program reads on Windows.
root=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)

missing=
for tool in mono:mono-complete Xvfb:xvfb xterm:xterm wget:wget xdotool:xdotool xwininfo:x11-utils xauth:xauth; do
    command -v "${tool%%:*}" >/dev/null || missing="$missing ${tool#*:}"
done
[ -f /usr/include/X11/Xlib.h ] || missing="$missing libx11-dev"
# The panel writes Japanese in "MS Gothic"; IPAGothic stands in for it.
fc-list :lang=ja | grep -q . || missing="$missing fonts-ipafont-gothic"
if [ -n "$missing" ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null || return 1
fi

gcc -shared -fPIC -O2 -o "$root/stubs/win32/libuser32.so" "$root"/stubs/win32/*.c -lX11 -lpthread -ldl || return 1
dotnet build "$root/src/MSMURS.vbproj" -nologo -v q || return 1

# The update server and the built-in repository: stubs/updates, with each modpack's mods zipped.
grep -q ' updates\.example$' /etc/hosts || echo '127.0.0.1 updates.example' >> /etc/hosts
for pack in "$root"/stubs/updates/*/mods; do
    (cd "${pack%/mods}" && rm -f mcsmodpack.zip && python3 -m zipfile -c mcsmodpack.zip mods)
done
mkdir -p "$root/.host"
if ! kill -0 "$(cat "$root/.host/server.pid" 2>/dev/null)" 2>/dev/null; then
    pkill -f 'http.server 80 ' && sleep 0.5   # one from another checkout
    (setsid sh -c 'echo $$ > "$0"; exec python3 -m http.server 80 --bind 127.0.0.1 --directory "$1"' \
        "$root/.host/server.pid" "$root/stubs/updates" >/dev/null 2>&1 &)
    for _ in $(seq 50); do wget -q -O /dev/null http://updates.example/MSMU_RS_Var && break; sleep 0.2; done
fi

# Windows' environment, under the names the program reads. The forms take no typing, and Mono's
# X input method code is not safe with a UI thread each: MONO_WINFORMS_XIM_STYLE=disabled.
export temp=${temp:-$root/.host/temp} appdata=${appdata:-$root/.host/appdata}
mkdir -p "$temp" "$appdata/.minecraft/mods"
export MONO_IOMAP=all MONO_WINFORMS_XIM_STYLE=disabled LANG=C.UTF-8 TERM=xterm ComSpec=$root/stubs/cmd.exe PATH=$root/stubs:$PATH
export LD_LIBRARY_PATH=$root/stubs/win32${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}
export LD_PRELOAD=$root/stubs/win32/libuser32.so
export MSMU_RS=$root/src/bin/Debug/net48/MSMU_RS.exe
