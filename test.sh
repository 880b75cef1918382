#!/usr/bin/env bash
# Builds everything and runs all tests under Mono and Xvfb (see README).
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build NordeRel.slnx -c Release || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
log=$(mktemp)
xvfb-run -a mono "$runner" tests/bin/Release/NordeRelTests.dll -noshadow -parallel none "$@" | tee "$log"
rc=${PIPESTATUS[0]}
# One plain closing line: "N passed, N failed".
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" |
  awk '{ print "tests: " ($1 - $2 - $3 - $4) " passed, " ($2 + $3) " failed, " $4 " skipped" }'
rm -f "$log"
exit "$rc"
