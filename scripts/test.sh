#!/usr/bin/env bash
# Builds everything and runs all the tests (MariaDB is started as needed).
set -e
cd "$(dirname "$0")/.."
dotnet build Autoprov.sln -nologo -v:q
DB_NAME=autoprov_test bash scripts/db.sh
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
set +e
mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow -parallel none -xml /tmp/autoprov-tests.xml
rc=$?
set -e
python3 - <<'PY'
import xml.etree.ElementTree as E
a = E.parse('/tmp/autoprov-tests.xml').getroot().find('assembly')
print(f"{a.get('passed')} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed, {a.get('skipped')} skipped")
PY
exit $rc
