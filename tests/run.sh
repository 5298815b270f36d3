#!/usr/bin/env bash
# Builds everything and runs the xunit tests under Mono; ends with "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build TORTERIO.PM.BasicActivities.slnx -nologo -v q || exit 1
runner="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
# A display of its own for the InputBox test (several test runs may share the machine).
xvfb_out=$(mktemp)
Xvfb -displayfd 1 -nolisten tcp >"$xvfb_out" 2>/dev/null &
xvfb_pid=$!
trap 'kill $xvfb_pid 2>/dev/null; rm -f "$xvfb_out"' EXIT
for i in $(seq 100); do [ -s "$xvfb_out" ] && break; sleep 0.1; done
display=$(head -n1 "$xvfb_out")
export DISPLAY=:$display
mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow -parallel none -xml tests/bin/results.xml "$@" | tee tests/bin/results.txt
status=${PIPESTATUS[0]}
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse('tests/bin/results.xml').getroot().find('assembly')
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed")
PY
exit $status
