#!/bin/bash
# The README's test command: builds the program and the tests, starts MariaDB, both stand-ins
# and two Xvfb displays (one with a window manager, which WindowTests need: Mono minimizes only
# through one), runs the test classes one at a time, and stops what it started.
set -e
cd "$(dirname "$0")/.."
export STUB_STATE=${STUB_STATE:-${TMPDIR:-/tmp}/branchsync-stubs}
export HO_STORE=$STUB_STATE/ho-store.json
export MONO_IOMAP=all
dotnet build tests/BranchSyncFromHO.Tests.vbproj -nologo -v q
Xvfb :91 -screen 0 1024x768x24 >/dev/null 2>&1 & X1=$!
Xvfb :92 -screen 0 1024x768x24 >/dev/null 2>&1 & X2=$!
sleep 2
DISPLAY=:92 openbox >/dev/null 2>&1 & WM=$!
trap 'bash stubs/services.sh stop; kill $WM $X1 $X2' EXIT
bash stubs/services.sh start
failed=0
out=$STUB_STATE/test-output.txt
: >"$out"
for class in $(grep -ho "^Public Class [A-Za-z]*Tests" tests/*.vb | cut -d' ' -f3); do
  display=:91; [ $class = WindowTests ] && display=:92
  DISPLAY=$display dotnet test tests/BranchSyncFromHO.Tests.vbproj --no-build --filter "FullyQualifiedName~.$class." >>"$out" 2>&1 || failed=1
done
grep -v warning "$out"
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\),.*/\1 \2/p' "$out" | awk '{f+=$1; p+=$2} END {print p " passed, " f " failed"}'
exit $failed
