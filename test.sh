#!/usr/bin/env bash
# Builds every part in the build and runs all tests (xunit under Mono; page tests start the site
# on port ${TEST_PORT:-8095} with start.sh).
set -eu
top=$(cd "$(dirname "$0")" && pwd)
cd "$top"
export MONO_IOMAP=all
dotnet build PridaLioPridaLio/src/PridaLioPridaLio.vbproj -nologo -v q
dotnet build AutoFillingAgent/example/FillExample.vbproj -nologo -v q
dotnet build tests/ESWeb.Tests/ESWeb.Tests.vbproj -nologo -v q
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
rc=0
mono "$runner" tests/ESWeb.Tests/bin/Debug/net48/ESWeb.Tests.dll -noshadow -xml tests/ESWeb.Tests/bin/results.xml || rc=$?
# The plain closing line: N passed, N failed.
python3 - <<'PY'
import xml.etree.ElementTree as E
a = E.parse("tests/ESWeb.Tests/bin/results.xml").getroot().find("assembly")
print("%s passed, %s failed" % (a.get("passed"), int(a.get("failed")) + int(a.get("errors"))))
PY
exit $rc
