#!/usr/bin/env bash
# Builds ZenviZo and starts it against the stand-ins in stubs/: the stand-in server on 127.0.0.1:8765
# and a scratch game folder in .run/game, with the launcher at .run/game/ZenviZo/ZenviZo.exe.
set -e
root=$(cd "$(dirname "$0")" && pwd)
dotnet build "$root/src/ZenviZo.vbproj" -nologo -v q
game="$root/.run/game"
mkdir -p "$game/ZenviZo"
cp -rn "$root/stubs/game/." "$game/"
cp "$root"/src/bin/Debug/net48/ZenviZo.* "$game/ZenviZo/"
python3 -m http.server 8765 --bind 127.0.0.1 --directory "$root/stubs/server" > "$root/.run/server.log" 2>&1 &
server=$!
trap 'kill $server' EXIT
display=()
[ -n "${DISPLAY:-}" ] || display=(xvfb-run -a)
cd "$game/ZenviZo"
PATH="$root/stubs/explorer:$PATH" MONO_IOMAP=all "${display[@]}" mono ZenviZo.exe
