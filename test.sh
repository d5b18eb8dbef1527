#!/usr/bin/env bash
# Installs what a fresh machine lacks, builds every part and runs every test.
# ./test.sh            all parts
# ./test.sh 014 011    only the tests of the parts named
set -e
cd "$(dirname "$0")"
scripts/install.sh
export MONO_REGISTRY_PATH=/tmp/lora-suite-test/registry
rm -rf /tmp/lora-suite-test
. scripts/env.sh
# no build servers or compiler servers left holding the output pipe
export MSBUILDDISABLENODEREUSE=1 DOTNET_CLI_USE_MSBUILD_SERVER=0 UseSharedCompilation=false
dotnet build LoRaSensorSuite.sln -nologo -v q
if [ -x stubs/sqlserver/start.sh ]; then
  stubs/sqlserver/start.sh
  trap 'stubs/sqlserver/stop.sh' EXIT
fi
fail=0; passed=0; failed=0
for proj in */tests/*.Tests.*proj; do
  part=${proj%%_*}
  if [ $# -gt 0 ] && [[ " $* " != *" $part "* ]]; then continue; fi
  out=$(mktemp)
  # to a file: services a test starts must not hold this script's output open
  xvfb-run -a dotnet test "$proj" --no-build > "$out" 2>&1 || fail=1
  cat "$out"
  line=$(grep -E "^(Passed|Failed)!" "$out" | tail -1)
  passed=$((passed + $(echo "$line" | sed -E 's/.*Passed: *([0-9]+).*/\1/;t;s/.*/0/')))
  failed=$((failed + $(echo "$line" | sed -E 's/.*Failed: *([0-9]+),.*/\1/;t;s/.*/0/')))
  [ -n "$line" ] || fail=1
done
echo "$passed passed, $failed failed"
exit $fail
