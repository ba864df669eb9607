#!/usr/bin/env bash
# Builds everything, starts MariaDB and the site (127.0.0.1:$SITE_PORT, default 8090, database
# $SITE_DB, default autoprov_site) and runs
# all the tests; the site is stopped after.
set -e
cd "$(dirname "$0")/.."
dotnet build Autoprov.sln -nologo -v:q
export SITE_PORT=${SITE_PORT:-8090}
export SITE_DB=${SITE_DB:-autoprov_site}
bash scripts/db.sh && mysql -uroot -e "DROP DATABASE IF EXISTS \`$SITE_DB\`"
PORT=$SITE_PORT DB_NAME=$SITE_DB NO_BUILD=1 bash scripts/start.sh
trap 'bash scripts/stop.sh $SITE_PORT' EXIT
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
