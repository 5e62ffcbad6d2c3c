#!/bin/bash
# Starts the program as its users run it, with what it needs from stubs/: the native stand-ins on
# LD_LIBRARY_PATH, the HTTPS port binding, and Xvfb when there is no display. Card readers come
# from WINSCARD_READERS (':'-separated card files); without it, one reader holds a copy of the
# sample card in ~/.webicc. Build first with the README's test command (or dotnet build src).
set -e
here=$(cd "$(dirname "$0")" && pwd)
make -s -C "$here/stubs"
bash "$here/stubs/https-binding.sh"
if [ -z "$WINSCARD_READERS" ]; then
    mkdir -p ~/.webicc
    [ -f ~/.webicc/Reader0.card ] || cp "$here/stubs/winscard/sample.card" ~/.webicc/Reader0.card
    export WINSCARD_READERS=~/.webicc/Reader0.card
fi
export LD_LIBRARY_PATH="$here/stubs/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" MONO_IOMAP=all
exe="$here/src/bin/Debug/net48/WebICCService132.exe"
if [ -n "$DISPLAY" ]; then exec mono "$exe"; else exec xvfb-run -a mono "$exe"; fi
