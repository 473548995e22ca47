#!/usr/bin/env bash
# Starts the example host for one job: ./example.sh <job> [input...] (jobs: see README.md).
set -eu
cd "$(dirname "$0")"
dotnet build Enterprise.sln -v q -nologo > .build.log || { cat .build.log; exit 1; }
export MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:$PWD/.eventlog
stubs/start-sqlserver.sh >/dev/null 2>&1
stubs/start-webservice.sh
exec xvfb-run -a mono example/bin/Debug/Example.exe "$@"
