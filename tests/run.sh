#!/bin/bash
# Builds EnvioGT, its tests and the stand-ins, and runs the tests under Xvfb (the tests start and
# stop the stand-ins themselves).
set -e
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build stubs/StandIns.vbproj -c Release -nologo -v q
dotnet build tests/EnvioGT.Tests.vbproj -c Release -nologo -v q
bash stubs/certs.sh tests/bin/Release/net48
set -o pipefail
rc=0
xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Release/net48/EnvioGT.Tests.dll -noshadow | tee /tmp/envio-tests.log || rc=$?
awk -F'[:,]' '/Total:/ { print $2 - $4 - $6 - $8 " passed, " $4 + $6 " failed" }' /tmp/envio-tests.log
exit $rc
