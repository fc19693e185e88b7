#!/bin/bash
# Builds the solution and runs every test project under Mono (inside Xvfb, for the forms),
# then prints one closing line "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build EldeBex.slnx -v q -nologo || exit 1
runner="$(dotnet nuget locals global-packages -l | sed "s/^global-packages: //")xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# A dll that crashes or hangs (killed after 15 minutes) gives no result line and fails the run.
run() { timeout -k 30 900 xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" "$1" -noshadow -parallel none 2>&1; }
result() { echo "$out" | grep -E '^ *=== TEST EXECUTION SUMMARY ===' -A 20 | grep -E 'Total: *[0-9]+' | tail -1; }
total=0; failed=0; rc=0
for dll in tests/*/bin/Debug/*.Tests.dll; do
  out=$(run "$dll"); r=$?
  # The X server dropping the connection ("Fatal IO error") ends a run before any result: run it once more.
  if [ $r -ne 124 ] && [ $r -ne 137 ] && [ -z "$(result)" ]; then
    echo "$out"; echo "no result from $dll (exit $r), running it again"; out=$(run "$dll"); r=$?
  fi
  echo "$out"
  line=$(result)
  t=$(echo "$line" | sed -nE 's/.*Total: *([0-9]+).*/\1/p'); f=$(echo "$line" | sed -nE 's/.*Failed: *([0-9]+).*/\1/p')
  e=$(echo "$line" | sed -nE 's/.*Errors: *([0-9]+).*/\1/p')
  [ -z "$t" ] && { echo "no result from $dll (exit $r)"; rc=1; failed=$((failed + 1)); continue; }
  total=$((total + t)); failed=$((failed + f + ${e:-0}))
  [ $r -ne 0 ] && rc=1
done
echo "$((total - failed)) passed, $failed failed"
[ $failed -eq 0 ] && exit $rc || exit 1
