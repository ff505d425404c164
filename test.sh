#!/bin/bash
# Builds everything, then runs the tests under a virtual display from a copy of the run folder
# (build/run), so the plug-in finds its folders as under the host; ends with "N passed, N failed".
set -e
cd "$(dirname "$0")"
bash build.sh
TAG=${BUILD_TAG:+-$BUILD_TAG}
RUN=build/run$TAG
RES=build/tests$TAG
dotnet build tests/Tests.vbproj -nologo -v q -c Release
rm -rf $RUN $RUN-home $RES && mkdir -p $RES $RUN-home
cp -r out$TAG $RUN
cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/*.dll ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe $RUN/
cat > $RUN/xunit.console.exe.config <<'XML'
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <runtime>
    <assemblyBinding xmlns="urn:schemas-microsoft-com:asm.v1"><probing privatePath="Plugins" /></assemblyBinding>
  </runtime>
</configuration>
XML
# Mono keeps HKCU under $HOME/.mono/registry: the tests get an empty home of their own, so
# nothing they write reaches the user's own settings.
export MONO_IOMAP=all HOME="$PWD/$RUN-home"
set +e
# A window manager, as on a desktop: forms are activated only under one.
timeout 1800 xvfb-run -a -s "-screen 0 1024x768x24" bash -c "openbox >/dev/null 2>&1 & sleep 1; mono $RUN/xunit.console.exe build/bin/$BUILD_TAG/Tests/Tests.dll -noshadow -noappdomain -xml $RES/results.xml" | tee $RES/output.txt
status=${PIPESTATUS[0]}
RES=$RES python3 - <<'PY'
import os, xml.etree.ElementTree as ET
a = ET.parse(os.environ["RES"] + "/results.xml").getroot().find("assembly")
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed")
PY
exit $status
