#!/bin/bash
# Builds the program and its tests, then runs the tests under Mono (on a virtual display when
# there is none).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build XLReportGen.Tests.vbproj -c Release -nologo -v q
out=bin/Release/net48
export MONO_IOMAP=all
run=(mono "$(cat $out/runner.txt)" "$out/XLReportGen.Tests.dll" -noshadow -parallel none)
if [ -z "${DISPLAY:-}" ]; then xvfb-run -a "${run[@]}"; else "${run[@]}"; fi
