#!/bin/bash
# Builds the solution and runs every test assembly under Mono with xunit.runner.console.
set -u
cd "$(dirname "$0")"
dotnet build Sysavia.slnx -c Release -nologo -v q || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
assemblies=$(ls */tests/bin/Release/net48/*.Tests.dll)
xvfb-run -a mono "$runner" $assemblies -noshadow | tee /tmp/xunit.$$.log
status=${PIPESTATUS[0]}
awk -F'[:,] *' '/Total: [0-9]+, Errors/ { t += $2; e += $4; f += $6; s += $8 }
  END { printf "%d passed, %d failed\n", t - e - f - s, f + e }' /tmp/xunit.$$.log
rm -f /tmp/xunit.$$.log
exit $status
