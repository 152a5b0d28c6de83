#!/bin/bash
# The README's test command: builds the program and the tests, starts MariaDB, both stand-ins
# and Xvfb (when there is no DISPLAY), runs the test classes one at a time, stops what it started.
set -e
cd "$(dirname "$0")/.."
export STUB_STATE=${STUB_STATE:-${TMPDIR:-/tmp}/branchsync-stubs}
export HO_STORE=$STUB_STATE/ho-store.json
export MONO_IOMAP=all
dotnet build tests/BranchSyncFromHO.Tests.vbproj -nologo -v q
if [ -z "$DISPLAY" ]; then
  Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 & XVFB=$!
  export DISPLAY=:99
fi
trap 'bash stubs/services.sh stop; [ -z "$XVFB" ] || kill $XVFB' EXIT
bash stubs/services.sh start
failed=0
for class in $(grep -ho "^Public Class [A-Za-z]*Tests" tests/*.vb | cut -d' ' -f3); do
  dotnet test tests/BranchSyncFromHO.Tests.vbproj --no-build --filter "FullyQualifiedName~.$class." || failed=1
done
exit $failed
