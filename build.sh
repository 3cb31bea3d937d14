#!/bin/bash
# Builds src, stubs, the example and the tests, starts the database replacement, then runs the
# tests under Mono (on a virtual screen: the dialog tests open real windows). Exits non-zero when
# a build or a test fails.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build tests/Tests.vbproj -nologo -v q -clp:ErrorsOnly
export WELVORA_TEST_DB=$(stubs/database/start.sh)
trap stubs/database/stop.sh EXIT
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
set +e
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" bin/Tests/Tests.dll -parallel none "$@" | tee bin/tests.log
status=${PIPESTATUS[0]}
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/echo "$((\1-\2-\3-\4)) passed, $((\2+\3)) failed, \4 skipped"/p' bin/tests.log | bash
exit $status
