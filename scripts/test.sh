#!/usr/bin/env bash
# Builds idxMemObj and its tests, then runs them under Mono and Xvfb against MariaDB on localhost.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/setup.sh
dotnet build tests/idxMemObj.Tests.vbproj -nologo -v quiet -clp:ErrorsOnly
export IDXMEM_MYSQL="${IDXMEM_MYSQL:-Server=localhost;Database=idxmem_test;Uid=idxmem;Pwd=idxmem;SslMode=None}"
packages=$(dotnet nuget locals global-packages --list | sed "s/^global-packages: *//")
runner="${packages%/}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
log=$(mktemp)
status=0
xvfb-run -a mono "$runner" tests/bin/Debug/net48/idxMemObj.Tests.dll -parallel none 2>&1 | tee "$log" || status=$?
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$log" | tail -1 || true)
if [ -n "$summary" ]; then
    read -r total errors failed skipped <<<"$(echo "$summary" | tr -dc '0-9 ' | tr -s ' ')"
    echo "$((total - errors - failed - skipped)) passed, $((failed + errors)) failed, ${skipped} skipped"
fi
exit $status
