#!/bin/bash
# Restores and builds everything, runs the xunit tests under Mono and Xvfb, one process per test
# class (Windows Forms under Mono keeps its state per process), and ends with "N passed, N failed".
# The results are read from the runner's event stream, so a class whose tests all finished counts
# even when Mono then stumbles while unloading the forms; a class that stops early counts as failed.
set -e
# One X server (Xvfb) serves every class of the run.
[ -n "$DISPLAY" ] || exec xvfb-run -a bash "$0" "$@"
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build TorneTix.sln -nologo -clp:ErrorsOnly
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
rm -rf tests/results && mkdir -p tests/results
# Each run starts from a new user's settings: Mono keeps the registry under the home folder.
export HOME=$(mktemp -d)
for cls in $(sed -n 's/^Public Class \([A-Za-z0-9]*Tests\)\b.*/\1/p' tests/*.vb | sort -u); do
  for try in 1 2; do
    # A Mono stuck in its own crash report ignores the stop signal and is killed 10 s later.
    timeout -k 10 300 mono "$runner" tests/bin/Debug/TorneTix.Tests.dll -noshadow -parallel none \
      -json -class "TorneTix.Tests.$cls" > "tests/results/$cls.log" 2>&1 || true
    # Mono's file dialogs end their own threads at times: a class that stopped early runs once more.
    grep -q '"message":"testCollectionFinished"' "tests/results/$cls.log" && break
  done
  grep -h '"testFailed"' "tests/results/$cls.log" | grep -o '"testName":"[^"]*"' || true
done
python3 - <<'PY'
import glob, re, sys
p = f = s = 0
for name in sorted(glob.glob('tests/results/*.log')):
    txt = open(name, errors='replace').read()
    names = re.findall(r'"message":"testStarting"[^\n]*?"testName":"([^"]*)"', txt)
    cp, cf, cs = (txt.count('"message":"test%s"' % k) for k in ('Passed', 'Failed', 'Skipped'))
    if '"message":"testCollectionFinished"' not in txt:
        cf += 1
        print(name, 'stopped early; last test started:', names[-1] if names else '(none)')
    p += cp; f += cf; s += cs
    if cf: print(name, cf, 'failed')
print(f'{p} passed, {f} failed' + (f', {s} skipped' if s else ''))
sys.exit(1 if f or not p else 0)
PY
