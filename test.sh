#!/usr/bin/env bash
# Builds the solution, starts the stub back end and runs every test project (net48 tests run under Mono,
# the WinForms ones under Xvfb).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build BackEnd.sln
bash stubs/AlerterServer/start.sh
trap 'bash stubs/AlerterServer/stop.sh' EXIT
for project in */tests/*.*proj; do
    xvfb-run -a dotnet test "$project" --no-build
done
