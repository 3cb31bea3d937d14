#!/bin/bash
# Builds src, stubs, the example and the tests, then runs the tests under Mono (on a virtual
# screen: the dialog tests open real windows). Exits non-zero when a build or a test fails.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build tests/Tests.vbproj -nologo -v q -clp:ErrorsOnly
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" bin/Tests/Tests.dll -parallel none "$@"
