#!/bin/bash
# The README's test command: starts the stand-in and PostgreSQL (stubs/standin.sh), builds the
# tests, runs them under Mono and Xvfb with xunit's console runner, and stops what it started.
cd "$(dirname "$0")/.."
bash stubs/standin.sh || exit 1
dotnet build tests -v q -nologo && \
    xvfb-run -a mono "$(dotnet nuget locals global-packages -l | sed 's/^[^ ]* //')"xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll
status=$?
bash stubs/standin.sh stop
exit $status
