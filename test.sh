#!/usr/bin/env bash
# Builds the program, its stand-ins (stubs/) and the tests, then runs all tests under Mono and Xvfb.
set -eu
cd "$(dirname "$0")"
dotnet build tests/BoatRaceCom.Tests.vbproj -nologo -v q
export MONO_IOMAP=all
trap 'kill $(jobs -p) 2>/dev/null || true' EXIT
for f in stubs/*/env.sh; do [ -e "$f" ] && . "$f"; done
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
log=$(mktemp)
set +e
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/bin/Debug/net48/BoatRaceCom.Tests.dll -parallel none "$@" 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
set -e
awk -F'[:,]' '/Total:/ { t=$2; e=$4; f=$6; s=$8 } END { printf "%d passed, %d failed, %d skipped\n", t-e-f-s, e+f, s }' "$log"
rm -f "$log"
exit $rc
