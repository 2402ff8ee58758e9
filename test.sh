#!/bin/bash
# Builds every project of the solution and runs the tests under Mono inside Xvfb.
# Ends with a line "Tests: N passed, N failed, N skipped"; exits non-zero when a test failed or none ran.
cd "$(dirname "$0")"
dotnet build Pricing.sln -nologo -v q -clp:ErrorsOnly || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
results=$(mktemp)
tests="tests/bin/Debug/net48/Tests.dll"
[ -n "$BUILD_SLOT" ] && tests="/tmp/build.$BUILD_SLOT/Tests/bin/Debug/net48/Tests.dll"
# Mono itself now and then aborts (heap corruption in native code) or hangs in its crash reporter; such a
# run leaves no results, and the tests are run once more.
for attempt in 1 2; do
    rm -f "$results"
    MONO_IOMAP=all timeout 600 xvfb-run -a mono "$runner" "$tests" -noshadow -xml "$results"
    grep -q "<assembly " "$results" 2>/dev/null && break
    echo "The test runner ended without results (attempt $attempt)."
done
python3 - "$results" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().find('assembly')
    passed, failed, skipped = int(a.get('passed')), int(a.get('failed')) + int(a.get('errors', 0)), int(a.get('skipped'))
except Exception:
    passed, failed, skipped = 0, 1, 0
print(f'Tests: {passed} passed, {failed} failed, {skipped} skipped')
sys.exit(1 if failed or not passed else 0)
PY
