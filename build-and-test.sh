#!/usr/bin/env bash
# Builds the solution for net48 and runs every test project under Mono (inside Xvfb, for the
# Windows Forms parts); prints "N passed, N failed" and exits non-zero on a failure.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Security.slnx -nologo -v q || exit 1
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
total=0; failed=0
for dll in */test/bin/Debug/net48/*.Tests.dll; do
  summary=$(cd "$(dirname "$dll")" && xvfb-run -a mono "$runner" "$(basename "$dll")" 2>&1 | tee /dev/stderr | grep -E "Total: [0-9]+" | tail -1)
  [ -n "$summary" ] || { echo "no result from $dll"; failed=$((failed + 1)); continue; }
  t=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary"); e=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary"); f=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
  total=$((total + t)); failed=$((failed + f + e))
done
echo "$((total - failed)) passed, $failed failed"
[ "$failed" -eq 0 ]
