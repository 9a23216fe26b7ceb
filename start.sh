#!/usr/bin/env bash
# Builds the program and starts it (the test window) under Mono, with the stand-ins from stubs/.
set -eu
cd "$(dirname "$0")"
dotnet build src/BoatRaceCom.vbproj -nologo -v q
export MONO_IOMAP=all
trap 'kill $(jobs -p) 2>/dev/null || true' EXIT
for f in stubs/*/env.sh; do [ -e "$f" ] && . "$f"; done
if [ -n "${DISPLAY:-}" ]; then
    mono src/bin/Debug/net48/BoatRaceCom.exe
else
    xvfb-run -a -s "-screen 0 1280x1024x24" mono src/bin/Debug/net48/BoatRaceCom.exe
fi
