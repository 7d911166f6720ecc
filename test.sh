#!/usr/bin/env bash
# Builds every project and runs every test assembly under Mono, in a virtual display (Xvfb), with the
# MariaDB of db/mariadb.sh running, each assembly for at most 5 minutes. Ends with "N passed, N failed";
# exits non-zero when a test failed.
set -uo pipefail
cd "$(dirname "$0")"
dotnet build Attendance.sln -c Release -nologo -v q || exit 1
bash db/mariadb.sh start || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
export MONO_IOMAP=all
passed=0; failed=0
run() { (cd "$(dirname "$dll")" && xvfb-run -a -s "-screen 0 1024x768x24" timeout 300 mono "$runner" "$(basename "$dll")" -noshadow 2>&1); }
for dll in tests/*.Tests/bin/Release/net48/*.Tests.dll; do
  out=$(run)
  # Mono can hang unloading the tests' AppDomain after the last test (its timer thread aborted
  # mid-sort, then the runner's exit waits on the unload), and xvfb-run's display can be gone at
  # once: such a run (hung with no failure, or without a display) is made once more
  if { ! grep -q "Total: \|\[FAIL\]" <<<"$out" && grep -q "Finished: " <<<"$out"; } || grep -q "Could not open display" <<<"$out"; then
    echo "$(basename "$dll"): the runner hung after its last test or had no display; running it again"; out=$(run)
  fi
  echo "$out" | grep -v "^  *at \|^\[\|^ok$\|^start download\|^Decompressing"
  totals=$(echo "$out" | grep -o "Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*" | tail -1)
  if [ -z "$totals" ]; then failed=$((failed + 1)); continue; fi
  read -r total errors fails <<<"$(echo "$totals" | tr -dc '0-9 ' | xargs)"
  passed=$((passed + total - errors - fails)); failed=$((failed + errors + fails))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
