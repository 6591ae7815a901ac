#!/usr/bin/env bash
# Builds, starts the site and its stand-ins (start.sh), and runs every test project under mono.
set -uo pipefail
cd "$(dirname "$0")"
. ./settings.env
export MONO_IOMAP=all
./build.sh || exit 1
./start.sh || exit 1
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48" -name xunit.console.exe | head -1)
passed=0; failed=0; status=0
for dll in 001_EsfaServicioWebServices/tests/bin/Debug/net48/EsfaServicio.Tests.dll \
           002_Cytenor/tests/bin/Debug/net48/Cytenor.Tests.dll \
           003_CytenorApplicationData/tests/bin/Debug/net48/CytenorApplicationData.Tests.dll \
           004_mdlinvoicingbo/tests/bin/Debug/net48/mdlinvoicingbo.Tests.dll; do
  out=$(mono "$runner" "$dll" -noshadow 2>&1); rc=$?
  echo "$out"
  [ $rc -eq 0 ] || status=1
  line=$(echo "$out" | grep -E "Total: [0-9]+" | tail -1)
  total=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/'); f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
  e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/'); s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  [ -n "$line" ] || { status=1; continue; }
  passed=$((passed + total - f - e - s)); failed=$((failed + f + e))
done
echo "$passed passed, $failed failed"
[ $failed -eq 0 ] || status=1
exit $status
