#!/bin/sh
# Builds every project of the repository and runs all tests under Mono inside xvfb-run.
set -e
cd "$(dirname "$0")"
for project in 001_Kundendisplay/tests 001_Kundendisplay/example; do
    dotnet build "$project"
done
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    001_Kundendisplay/tests/bin/Debug/net48/KundendisplayTests.dll
