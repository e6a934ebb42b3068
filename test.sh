#!/bin/sh
# Builds both programs, the stand-ins and the tests into build/, and runs the tests under Mono.
# Needs what .ci/run installs (mono-complete, sqlite3, gcc) and an X display in DISPLAY.
set -e
cd "$(dirname "$0")"
for project in 001_DORDAROStart/src/DORDAROStart.vbproj 002_DORDARO/src/App.vbproj stubs/UpdateServer/UpdateServer.vbproj \
               stubs/JALNODOR/JALNODOR.vbproj tests/Host/Host.vbproj tests/Tests.vbproj; do
  dotnet build -nologo -v q "$project"
done
status=0
MONO_IOMAP=all mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  build/tests/Tests.dll -parallel none -xml build/tests/results.xml || status=$?
python3 -c "
import xml.etree.ElementTree as t; a = t.parse('build/tests/results.xml').find('assembly')
print(a.get('passed') + ' passed, ' + str(int(a.get('failed')) + int(a.get('errors'))) + ' failed')"
exit $status
