#!/bin/bash
# Restores and builds everything, runs the xunit tests under Mono and Xvfb, and ends with the
# line "N passed, N failed".
set -e
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build TorneTix.sln -nologo -clp:ErrorsOnly
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
rm -f tests/results.xml
timeout 2400 xvfb-run -a mono "$runner" tests/bin/Debug/TorneTix.Tests.dll -noshadow -parallel none -xml tests/results.xml || true
python3 - <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    root = ET.parse('tests/results.xml').getroot()
except Exception as e:
    print('0 passed, 1 failed'); sys.exit(1)
p = f = s = 0
for a in root.iter('assembly'):
    p += int(a.get('passed', 0)); f += int(a.get('failed', 0)) + int(a.get('errors', 0) or 0); s += int(a.get('skipped', 0))
print(f'{p} passed, {f} failed' + (f', {s} skipped' if s else ''))
sys.exit(1 if f or not p else 0)
PY
