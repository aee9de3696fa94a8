#!/usr/bin/env bash
# Builds everything (launcher, library, stand-ins, tests) and runs all tests under Mono in Xvfb.
# Installs Mono and Xvfb first when they are missing.
set -euo pipefail
cd "$(dirname "$0")/.."

if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb >/dev/null
fi

dotnet build tests/Tests.vbproj -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
status=0
xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -noappdomain | tee /tmp/geomapperstart-tests.log || status=$?

# The closing line in the plain form: "N passed, N failed".
summe=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' /tmp/geomapperstart-tests.log | tail -1 | grep -o '[0-9]\+' | tr '\n' ' ')
read -r total errors failed skipped <<<"${summe:-0 0 0 0}"
echo "Tests: $((total - errors - failed - skipped)) passed, $((errors + failed)) failed"
exit $status
