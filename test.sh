#!/usr/bin/env bash
# Builds everything, then runs the tests under Mono and Xvfb; ends with the line "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
bash build.sh || exit 1
packages=$(dotnet nuget locals global-packages --list | sed 's/^[^:]*: *//')
# The tests keep their registry (Mono keeps it under HOME) and logs apart from the user's.
export MONO_IOMAP=all HOME="$PWD/out/home"
rm -rf "$HOME" && mkdir -p "$HOME"
# Mono now and then hangs as a process exits: the runner gets 20 minutes, and the summary it printed decides.
xvfb-run -a timeout -k 10 1200 mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" out/Tests.dll -parallel none -noshadow | tee out/test.log
rc=${PIPESTATUS[0]}
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' out/test.log | tail -1)
total=$(echo "$summary" | sed 's/Total: \([0-9]*\).*/\1/'); failed=$(echo "$summary" | sed 's/.*Failed: \([0-9]*\)/\1/')
errors=$(echo "$summary" | sed 's/.*Errors: \([0-9]*\),.*/\1/')
echo "$((${total:-0} - ${failed:-0})) passed, $((${failed:-0} + ${errors:-0})) failed"
[ -n "$summary" ] && rc=$(( ${failed:-0} + ${errors:-0} > 0 ))
exit $rc
