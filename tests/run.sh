#!/usr/bin/env bash
# The README's test command. Builds both parts and the tests, serves a copy of the web root with
# the test seeding page (tests/Seed) through start.sh on test ports, runs the xunit tests under
# Mono, stops the host and prints "N passed, N failed".
set -eu
top=$(cd "$(dirname "$0")/.." && pwd)
work=$(mktemp -d)
export LANG=en_US.UTF-8
dotnet build "$top/tests/WebLink.Tests.vbproj" -nologo -v q
dotnet build "$top/tests/Seed/WebLink.Seed.vbproj" -nologo -v q

web=$work/web
mkdir -p "$web/bin"
cp -r "$top/WebLink/src/"*.aspx "$top/WebLink/src/Web.config" "$top/WebLink/src/img" "$top/tests/Seed/Seed.aspx" "$web/"
cp "$top/WebLink/src/bin/"*.dll "$top/tests/Seed/bin/WebLink.Seed.dll" "$web/bin/"
export WEB_ZONEDIAL_DB=$work/web.db CUSTOM_INVOICE_FILE=$work/custom_invoice.txt
export TEST_WEB_URL=http://127.0.0.1:${TEST_PORT:-8181}/
WEB_ROOT=$web RUN_DIR=$work/run PORT=${TEST_PORT:-8181} FASTCGI_PORT=${TEST_FASTCGI_PORT:-9191} ZONEDIAL_DB=$WEB_ZONEDIAL_DB \
    bash "$top/start.sh" >"$work/host.log" 2>&1 &
host=$!
trap 'kill $host 2>/dev/null; wait $host 2>/dev/null || true; rm -rf "$work"' EXIT
for _ in $(seq 60); do
    curl -sf -o /dev/null "${TEST_WEB_URL}Seed.aspx" && break
    sleep 1
done

runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
status=0
mono "$runner" "$top/tests/bin/WebLink.Tests.dll" -noshadow -parallel none -xml "$work/results.xml" || status=$?
passed=$(grep -o 'result="Pass"' "$work/results.xml" | wc -l)
failed=$(grep -o 'result="Fail"' "$work/results.xml" | wc -l)
echo "$passed passed, $failed failed"
exit $status
