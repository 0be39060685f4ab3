#!/usr/bin/env bash
# Builds devUC, its stand-ins, the example and the tests, then runs the tests under Mono and Xvfb:
# a first pass without the -v3 switch and a second pass with it. Prints "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/devUC.Tests.vbproj -nologo -v q || exit 1
dotnet build example/UCHost.vbproj -nologo -v q || exit 1
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
dll=tests/bin/Debug/net48/devUC.Tests.dll
log=$(mktemp)
xvfb-run -a mono "$runner" "$dll" -parallel none -notrait Version=3 2>&1 | tee "$log"
xvfb-run -a mono "$runner" "$dll" -parallel none -trait Version=3 -trait Switch=-v3 2>&1 | tee -a "$log"
python3 - "$log" <<'PY'
import re, sys
text = open(sys.argv[1]).read()
runs = re.findall(r'Total: (\d+), Errors: (\d+), Failed: (\d+), Skipped: (\d+)', text)
total = sum(int(r[0]) for r in runs); failed = sum(int(r[1]) + int(r[2]) for r in runs)
skipped = sum(int(r[3]) for r in runs)
print(f"{total - failed - skipped} passed, {failed} failed")
sys.exit(0 if len(runs) == 2 and failed == 0 and total > 0 else 1)
PY
