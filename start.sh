#!/usr/bin/env bash
# Starts the program as a user runs it here: builds what changed, starts the stand-in server
# (stubs/server) and runs the program under Mono in its own working folder run/work (under
# xvfb-run when there is no display). The server stops when the program exits.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -nologo -v q myPlayerPPC/src/myPlayerPPC.vbproj
player="$PWD/stubs/player/bin/Debug/net48/CorePlayer.exe"
source stubs/server/serve.sh start
export MONO_IOMAP=all
exe="$PWD/myPlayerPPC/src/bin/Debug/net48/myPlayerPPC.exe"
mkdir -p run/work/Downloads
cd run/work
# options.ini gets only what a run here needs, each key once; the program keeps the rest.
seed() { grep -q "^$1=" options.ini 2>/dev/null || printf '%s=%s\r\n' "$1" "$2" >> options.ini; }
seed download_path "$PWD/Downloads"
for key in player tv_player rtmp_player radio_player; do seed $key "$player"; done
xvfb=(); [ -n "${DISPLAY:-}" ] || xvfb=(xvfb-run -a -s "-screen 0 240x320x24")
"${xvfb[@]}" mono "$exe"
