#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, then runs the tests under Mono in Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build MTPROPLUS.sln -nologo -v quiet
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
set +e
xvfb-run -a mono "$runner" tests/MTPROPLUS.Tests/bin/Debug/net48/MTPROPLUS.Tests.dll -parallel none -noColor | tee test-results.txt
status=${PIPESTATUS[0]}
set -e
summary=$(grep -E 'Total: [0-9]+' test-results.txt | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
echo "$((total - failed)) passed, $((failed + errors)) failed"
rm -f test-results.txt
exit "$status"
