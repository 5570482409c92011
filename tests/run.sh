#!/usr/bin/env bash
# Builds the program, its stand-ins and the tests, runs the tests under Mono and prints
# "N passed, N failed". Each test that needs a stand-in starts its own (see TestSystem.vb) and
# stops it when done. Exits non-zero when a test fails.
set -uo pipefail
cd "$(dirname "$0")/.."

for project in stubs/SqlServer/SqlServer.vbproj stubs/Azure/Azure.vbproj stubs/AiVoice/AiVoice.vbproj stubs/ResServer/ResServer.vbproj tests/GaldeLio.Tests.vbproj; do
    dotnet build "$project" -nologo -v q -clp:ErrorsOnly || exit 1
done

packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"

log=$(mktemp)
# The status comes from the runner's summary: Mono can abort its timer thread mid-sort while the
# runner exits after the summary, and the runner then exits 1 although every test passed.
timeout 3000 mono "$runner" tests/bin/Debug/net48/GaldeLio.Tests.dll -noshadow -noappdomain -parallel none 2>&1 | tee "$log"

summary=$(grep -E "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+" "$log" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
rm -f "$log"
if [ -z "$summary" ]; then echo "0 passed, 1 failed"; exit 1; fi
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
[ "$((failed + errors))" -eq 0 ]
