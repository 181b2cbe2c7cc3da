#!/usr/bin/env bash
# Builds the add-in, the stand-ins, the host example and the tests, then runs the tests under Mono
# and Xvfb with xunit's console runner.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/OpenXL.Tests.vbproj -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
log=$(mktemp)
set +e
MONO_IOMAP=all xvfb-run -a mono "$runner" tests/bin/Debug/net48/OpenXL.Tests.dll -noshadow -nocolor | tee "$log"
status=${PIPESTATUS[0]}
set -e
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$log" | tail -n 1)
read -r total errors failed skipped <<<"$(echo "$summary" | tr -cd '0-9 ' | tr -s ' ')"
echo "$((total - errors - failed - skipped)) passed, $((failed + errors)) failed"
exit "$status"
