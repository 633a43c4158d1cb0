#!/usr/bin/env bash
# Starts the program as a user runs it: built for net48, run with Mono (MONO_IOMAP=all maps the
# "\" in its paths, LANG gives the pt-BR culture the code assumes), under Xvfb when there is no
# display. It runs in the folder NFE_PASTA (default ~/NFeNFCeBelsaRia), which holds the
# C:\Taltedex_\Banco folder of the database access file.
set -e
repo=$(cd "$(dirname "$0")/.." && pwd)
pasta=${NFE_PASTA:-$HOME/NFeNFCeBelsaRia}
dotnet build "$repo/src/NFeNFCeBelsaRia.vbproj" -o "$repo/build/app" -nologo -v q
mkdir -p "$pasta"
"$repo/scripts/preparar-pasta.sh" "$pasta"
cd "$pasta"
export MONO_IOMAP=all LANG=pt_BR.UTF-8
xvfb=(); [ -n "$DISPLAY" ] || xvfb=(xvfb-run -a -s "-screen 0 1280x1024x24")
exec "${xvfb[@]}" mono "$repo/build/app/NFeNFCeBelsaRia.exe" "$@"
