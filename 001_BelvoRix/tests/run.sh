#!/usr/bin/env bash
# Builds the program, its stand-ins and the tests, runs the tests under Mono (the forms on a
# virtual display when there is none), and ends with the line "N passed, N failed".
set -uo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
dotnet build "$here/BelvoRix.Tests.vbproj" -nologo -v q || exit 1
runner="$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48" -name xunit.console.exe | head -n 1)"
results="$here/bin/results.xml"
rm -f "$results"
cd "$here/bin/Debug/net48"
wrap=()
[ -n "${DISPLAY:-}" ] || wrap=(xvfb-run -a)
"${wrap[@]}" mono "$runner" BelvoRix.Tests.dll -parallel none -noshadow -xml "$results"
[ -f "$results" ] || { echo "0 passed, 1 failed"; exit 1; }
passed=$(grep -o 'passed="[0-9]*"' "$results" | head -n 1 | grep -o '[0-9]*')
failed=$(grep -o 'failed="[0-9]*"' "$results" | head -n 1 | grep -o '[0-9]*')
errors=$(grep -o 'errors="[0-9]*"' "$results" | head -n 1 | grep -o '[0-9]*')
failed=$((failed + errors))
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
