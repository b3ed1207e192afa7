#!/usr/bin/env bash
# Builds every project, starts what the tests need, runs the xunit tests under Mono and
# prints the closing line "N passed, N failed". Exits non-zero when a build or a test fails.
set -uo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build Spread.sln -nologo -v q -clp:ErrorsOnly || exit 1
# Starts the database, the SMTP server and the sites (start.sh); stops them after, unless they were up.
(exec 3<>/dev/tcp/127.0.0.1/80) 2>/dev/null || trap 'bash start.sh stop' EXIT
bash start.sh || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
mono "$runner" tests/Spread.Tests/bin/Debug/net48/Spread.Tests.dll -noshadow -parallel none | tee /tmp/spread-tests.log
line=$(grep -E "Total: [0-9]+" /tmp/spread-tests.log | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line"); failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line"); skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
[ -n "$line" ] || { total=0; failed=1; errors=0; skipped=0; }
failed=$((failed + errors))
echo "$((total - failed - skipped)) passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$total" -gt 0 ]
