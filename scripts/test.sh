#!/usr/bin/env bash
# Builds everything, starts MariaDB and the site (127.0.0.1:$SITE_PORT, default 8090, database
# $SITE_DB, default autoprov_site, both fresh) and runs all the tests; the sites are stopped after.
set -e
cd "$(dirname "$0")/.."
dotnet build Autoprov.sln -nologo -v:q
export SITE_PORT=${SITE_PORT:-8090}
export SITE_DB=${SITE_DB:-autoprov_site}
# A second instance (port + 10, database ${SITE_DB}_b) is the peer of the sync and import tests.
export SITE2_PORT=$((SITE_PORT + 10)) SITE2_DB=${SITE_DB}_b
bash scripts/db.sh && mysql -uroot -e "DROP DATABASE IF EXISTS \`$SITE_DB\`; DROP DATABASE IF EXISTS \`$SITE2_DB\`"
trap 'bash scripts/stop.sh $SITE_PORT; bash scripts/stop.sh $SITE2_PORT' EXIT
bash scripts/stop.sh $SITE_PORT; bash scripts/stop.sh $SITE2_PORT; rm -rf "run/$SITE_PORT" "run/$SITE2_PORT"
PORT=$SITE_PORT DB_NAME=$SITE_DB NO_BUILD=1 bash scripts/start.sh
PORT=$SITE2_PORT DB_NAME=$SITE2_DB NO_BUILD=1 bash scripts/start.sh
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
