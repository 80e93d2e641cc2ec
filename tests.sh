#!/usr/bin/env bash
# Builds both parts, the stand-ins and the tests, starts the stand-in server (stubs/server, on a
# free port; http_proxy points at it), then runs the tests under Mono (Xvfb where there is no
# display); each test makes a working folder of its own (TestPlace). Prints "N passed, N failed" last.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -nologo -v q myPlayerPPC/tests/myPlayerPPC.Tests.vbproj
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
tests="$PWD/myPlayerPPC/tests/bin/Debug/net48/myPlayerPPC.Tests.dll"
source stubs/server/serve.sh tests
export MONO_IOMAP=all
xvfb=(); [ -n "${DISPLAY:-}" ] || xvfb=(xvfb-run -a -s "-screen 0 800x600x24")
rm -rf run/tests-work
mkdir -p run/tests-work
set +e
(cd run/tests-work && "${xvfb[@]}" mono "$runner" "$tests" -noappdomain -parallel none -xml ../tests.xml "$@") | tee run/tests.log
rc=${PIPESTATUS[0]}
set -e
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse("run/tests.xml").getroot().find("assembly")
print(f"{int(a.get('passed'))} passed, {int(a.get('failed'))+int(a.get('errors','0'))} failed, {int(a.get('skipped'))} skipped")
PY
exit $rc
