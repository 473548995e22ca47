#!/usr/bin/env bash
# Builds everything, starts the stand-ins and runs all tests under Mono (WinForms under xvfb-run).
set -eu
cd "$(dirname "$0")"
dotnet build Enterprise.sln -v q -nologo
export MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:$PWD/.eventlog
stubs/stop.sh
stubs/start-sqlserver.sh >/dev/null
stubs/start-webservice.sh
trap stubs/stop.sh EXIT
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
set +e
xvfb-run -a mono "$runner" tests/bin/Debug/Tests.dll -noshadow -parallel none "$@" | tee .test.log
rc=${PIPESTATUS[0]}
set -e
# The closing line in the plain form CI reads.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' .test.log | tail -1 |
  while read -r t e f s; do echo "$((t - f - s)) passed, $((f + e)) failed, $s skipped"; done
exit $rc
