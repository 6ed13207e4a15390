#!/usr/bin/env bash
# Builds the whole solution, runs every test project under Mono and ends with "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
dotnet build BriveRiaConnect.sln -nologo -v quiet || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
mono "$runner" */tests/bin/Debug/net48/*.Tests.dll -noshadow | tee /tmp/xunit-$$.log
rc=${PIPESTATUS[0]}
awk 'match($0, /Total: *[0-9]+, Errors: *[0-9]+, Failed: *[0-9]+, Skipped: *[0-9]+/) {
       split(substr($0, RSTART, RLENGTH), n, /[^0-9]+/); t += n[2]; e += n[3]; f += n[4]; s += n[5] }
     END { printf "%d passed, %d failed\n", t - e - f - s, e + f }' /tmp/xunit-$$.log
rm -f /tmp/xunit-$$.log
exit $rc
