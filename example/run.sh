#!/bin/bash
# The README's start command: starts PostgreSQL and the stand-in (stubs/standin.sh), builds the
# example and runs it under Mono, on the display that is set or else under Xvfb.
cd "$(dirname "$0")/.."
bash stubs/standin.sh || exit 1
dotnet build example -v q -nologo >/dev/null || exit 1
if [ -n "$DISPLAY" ]; then
    mono example/bin/Debug/net48/Example.exe
else
    xvfb-run -a mono example/bin/Debug/net48/Example.exe
fi
