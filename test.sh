#!/usr/bin/env bash
# Builds every part (library, example, both programs, stand-ins) and runs all tests under Mono.
set -e
cd "$(dirname "$0")"
for project in dorvaRia/example/Example.vbproj dorvaRia/tests/dorvaRia.Tests.vbproj tests/Programs.Tests.csproj; do
  dotnet build "$project" -nologo -v q
done
bash stubs/FTServer/cert.sh
out=$(mktemp)
set +e
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
  dorvaRia/tests/bin/Debug/net48/dorvaRia.Tests.dll tests/bin/Debug/net48/Programs.Tests.dll | tee "$out"
rc=${PIPESTATUS[0]}
awk '/Total:/ { gsub(",", ""); total += $3; failed += $5 + $7 } END { print total - failed " passed, " failed " failed" }' "$out"
exit $rc
