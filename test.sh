#!/usr/bin/env bash
# Builds the whole suite (Enterprise.sln) and runs every test project under tests/ with
# Mono and the xunit 2.9.3 net48 console runner, under Xvfb for the parts that open forms.
set -u
cd "$(dirname "$0")"
dotnet build Enterprise.sln -nologo -v q || exit 1
runner=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export MONO_IOMAP=all
passed=0; failed=0; rc=0
for proj in tests/*/*.*proj; do
  name=$(basename "${proj%.*}")
  dll=$(ls "$(dirname "$proj")"/bin/Debug/net48/"$name".dll)
  out=$(xvfb-run -a mono "$runner" "$dll" 2>&1); r=$?
  echo "$out"
  line=$(echo "$out" | grep -E "^ +$name +Total:" | tail -1)
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/'); e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/'); f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/'); s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  if [ -z "$line" ]; then echo "$name: no result"; rc=1; continue; fi
  passed=$((passed + t - f - s)); failed=$((failed + f + e))
  [ $r -ne 0 ] && rc=1
done
echo "$passed passed, $failed failed"
[ $failed -eq 0 ] || rc=1
exit $rc
