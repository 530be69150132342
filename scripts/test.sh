#!/usr/bin/env bash
# Builds the program and its tests, starts what they need and runs them under Mono; prints "N passed, N failed".
source "$(dirname "$0")/services.sh"
TESTS="$ROOT/tests/FacAssetMgmt2.Tests"
build_all
dotnet build "$TESTS/FacAssetMgmt2.Tests.vbproj" -nologo -v q
sed -i "s/127\.0\.0\.1,[0-9]*/127.0.0.1,$TDS_PORT/" "$TESTS/bin/FacAssetMgmt2.Tests.dll.config"   # the tests' own database: this run's
stop_all
trap stop_all EXIT INT TERM
start_pg
load_db
start_tds
start_site
RUNNER="$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe"
set +e
# Under Mono the runner can hang in its AppDomain unload after the last test: a minute after "Finished:"
# it is stopped, and the tests' own lines (-verbose) give the counts.
WEB_PORT="$WEB_PORT" TDS_PORT="$TDS_PORT" mono "$RUNNER" "$TESTS/bin/FacAssetMgmt2.Tests.dll" -noshadow -parallel none -verbose \
  > "$RUN/tests.log" 2>&1 &
runner=$!
tail -n +1 -f --pid=$runner "$RUN/tests.log" | grep -v -e '\[STARTING\]' -e '\[FINISHED\]' &
shown=$!
left=60
while kill -0 $runner 2>/dev/null; do
  grep -q '^  Finished:' "$RUN/tests.log" && { left=$((left - 1)); [ $left -le 0 ] && kill $runner; }
  sleep 1
done
wait $runner; rc=$?
wait $shown
total=$(grep -Eo 'Total: [0-9]+' "$RUN/tests.log" | tail -1 | grep -Eo '[0-9]+')
failed=$(grep -Eo 'Failed: [0-9]+' "$RUN/tests.log" | tail -1 | grep -Eo '[0-9]+')
errors=$(grep -Eo 'Errors: [0-9]+' "$RUN/tests.log" | tail -1 | grep -Eo '[0-9]+')
skipped=$(grep -Eo 'Skipped: [0-9]+' "$RUN/tests.log" | tail -1 | grep -Eo '[0-9]+')
if [ -z "$total" ] && grep -q '^  Finished:' "$RUN/tests.log"; then   # stopped in the hang
  total=$(grep -c '\[FINISHED\]' "$RUN/tests.log"); failed=$(grep -c '\[FAIL\]' "$RUN/tests.log")
  skipped=$(grep -c '\[SKIP\]' "$RUN/tests.log"); rc=$failed
fi
failed=$(( ${failed:-0} + ${errors:-0} ))
echo "$(( ${total:-0} - failed - ${skipped:-0} )) passed, $failed failed"
[ "${total:-0}" -gt 0 ] && [ "$rc" = 0 ]
