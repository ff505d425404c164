#!/bin/bash
# Builds everything, then runs the tests under a virtual display; ends with "N passed, N failed".
set -e
cd "$(dirname "$0")"
bash build.sh
dotnet build tests/Tests.vbproj -nologo -v q -c Release -o build/tests
export MONO_IOMAP=all
set +e
xvfb-run -a mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" build/tests/Tests.dll -noshadow -xml build/tests/results.xml | tee build/tests/output.txt
status=${PIPESTATUS[0]}
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse("build/tests/results.xml").getroot().find("assembly")
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed")
PY
exit $status
