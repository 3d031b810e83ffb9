#!/bin/sh
# Builds every part and runs all tests (NUnit console under Mono and Xvfb); prints "N passed, N failed".
set -e
cd "$(dirname "$0")"
dotnet build ExpSuite.slnx -v q -nologo
RUNNER=$(ls ~/.nuget/packages/nunit.consolerunner/3.22.0/tools/nunit3-console.exe)
set +e
MONO_IOMAP=all xvfb-run -a mono "$RUNNER" --inprocess --result=TestResult.xml \
  ExpSuite/test/bin/Debug/ExpSuite.Tests.dll \
  001_ExpSuite/test/bin/Debug/Tonelag.Tests.dll \
  002_ExpSuite/test/bin/Debug/ExpSuite002.Tests.dll \
  003_ExpSuite/test/bin/Debug/ExpSuite003.Tests.dll \
  004_ExpSuite/test/bin/Debug/ExpSuite004.Tests.dll \
  005_ExpSuite/test/bin/Debug/ExpSuite005.Tests.dll
RC=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
r = ET.parse("TestResult.xml").getroot()
print(f"{r.get('passed')} passed, {r.get('failed')} failed")
PY
exit $RC
