#!/bin/bash
# Restores and builds everything, runs the xunit tests under Mono and Xvfb (one process per test
# class: Windows Forms under Mono keeps state per process), and ends with "N passed, N failed".
set -e
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build TorneTix.sln -nologo -clp:ErrorsOnly
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
rm -rf tests/results && mkdir -p tests/results
for cls in $(sed -n 's/^Public Class \([A-Za-z0-9]*Tests\)\b.*/\1/p' tests/*.vb | sort -u); do
  timeout 300 xvfb-run -a mono "$runner" tests/bin/Debug/TorneTix.Tests.dll -noshadow -parallel none \
    -class "TorneTix.Tests.$cls" -xml "tests/results/$cls.xml" || echo "$cls: runner ended with $?"
  [ -s "tests/results/$cls.xml" ] || echo "<assemblies><assembly passed=\"0\" failed=\"1\"/></assemblies>" > "tests/results/$cls.xml"
done
python3 - <<'PY'
import glob, sys, xml.etree.ElementTree as ET
p = f = s = 0
for name in glob.glob('tests/results/*.xml'):
    try:
        root = ET.parse(name).getroot()
    except Exception:
        f += 1; continue
    for a in root.iter('assembly'):
        p += int(a.get('passed', 0)); f += int(a.get('failed', 0)) + int(a.get('errors', 0) or 0); s += int(a.get('skipped', 0))
print(f'{p} passed, {f} failed' + (f', {s} skipped' if s else ''))
sys.exit(1 if f or not p else 0)
PY
