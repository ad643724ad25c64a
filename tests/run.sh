#!/usr/bin/env bash
# Builds the site and the tests, runs the tests against the real host, and prints "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build src/App.vbproj -nologo -v q && dotnet build tests/Tests.vbproj -nologo -v q || exit 1
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
mono "$runner" tests/bin/Tests.dll -noshadow | tee tests/bin/results.txt
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' tests/bin/results.txt | tail -1 | tr -dc '0-9,')
IFS=, read -r total errors failed <<< "$summary"
echo "$((total - errors - failed)) passed, $((errors + failed)) failed"
[ -n "$total" ] && [ "$((errors + failed))" = 0 ]
