#!/usr/bin/env bash
# Builds every project, runs every test assembly under Mono and Xvfb, and ends with "N passed, N failed".
set -o pipefail
cd "$(dirname "$0")"
dotnet build ControlsTPV.slnx -nologo -v q || exit 1
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
log=$(mktemp)
xvfb-run -a mono "$runner" */tests/bin/Debug/net48/*Tests.dll 2>&1 | tee "$log"
rc=$?
awk -F'[:,]' '/ Total: /{t+=$2; e+=$4; f+=$6; s+=$8} END{printf "%d passed, %d failed\n", t-e-f-s, f+e; exit (f+e>0)}' "$log" || rc=1
rm -f "$log"
exit $rc
