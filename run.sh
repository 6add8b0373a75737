#!/usr/bin/env bash
# Builds and starts Power Radio under Mono, on $DISPLAY when set, else on a 480x800 Xvfb screen.
set -e
cd "$(dirname "$0")"
dotnet build -v q -nologo PowerRadio/src/PowerRadio.vbproj
. stubs/device.sh
cd PowerRadio/src/bin/Debug/net48
if [ -n "$DISPLAY" ]; then
    exec env MONO_IOMAP=all mono PowerRadio.exe
fi
exec xvfb-run -a -s "-noreset -screen 0 480x800x24" env MONO_IOMAP=all mono PowerRadio.exe
