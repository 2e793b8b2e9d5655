#!/usr/bin/env bash
# Installs what this machine lacks, builds everything and runs every test (in a fresh machine folder).
set -euo pipefail
cd "$(dirname "$0")"
bash scripts/install.sh
dotnet build tests/EZFormat.Tests.vbproj -nologo -v q -clp:ErrorsOnly
bash stubs/server/start.sh
export SERVER_LOG="$PWD/.server/access.log"
packages="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
tests="$PWD/tests/bin/Debug/net48/EZFormat.Tests.dll"
export MACHINE="$PWD/.machine-test" FRESH=1
source scripts/machine.sh
set +e
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" "$tests" -noshadow -parallel none > "$MACHINE/xunit.log" 2>&1
status=$?
cat "$MACHINE/xunit.log"
set -e
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$MACHINE/xunit.log" | tail -1 | {
  read -r total errors failed skipped || exit 1
  echo "$((total - errors - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"
}
exit "$status"
