#!/usr/bin/env bash
# Builds both parts, the stand-ins and the tests, then runs the tests under Mono (Xvfb where
# there is no display). Prints "N passed, N failed" last.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -nologo -v q 002_myPlayerPPC/tests/myPlayerPPC.Tests.vbproj
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export MONO_IOMAP=all
xvfb=(); [ -n "${DISPLAY:-}" ] || xvfb=(xvfb-run -a -s "-screen 0 800x600x24")
mkdir -p run
set +e
"${xvfb[@]}" mono "$runner" 002_myPlayerPPC/tests/bin/Debug/net48/myPlayerPPC.Tests.dll -noappdomain -parallel none -xml run/tests.xml "$@" | tee run/tests.log
rc=${PIPESTATUS[0]}
set -e
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse("run/tests.xml").getroot().find("assembly")
print(f"{int(a.get('passed'))} passed, {int(a.get('failed'))+int(a.get('errors','0'))} failed, {int(a.get('skipped'))} skipped")
PY
exit $rc
