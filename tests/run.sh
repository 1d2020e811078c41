#!/bin/bash
# Builds the program and its tests, then runs the tests under Mono (on a virtual display when
# there is none).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build XLReportGen.Tests.vbproj -c Release -nologo -v q
out=bin/Release/net48
export MONO_IOMAP=all
run=(mono "$(cat $out/runner.txt)" "$out/XLReportGen.Tests.dll" -noshadow -parallel none)
[ -n "${DISPLAY:-}" ] || run=(xvfb-run -a "${run[@]}")
"${run[@]}" | tee "$out/results.txt"
# The closing line: N passed, N failed.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$out/results.txt" |
  while read -r total errors failed skipped; do
    echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
  done
