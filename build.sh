#!/bin/sh
# Builds every project of the repository and runs all tests under Mono inside xvfb-run.
set -e
cd "$(dirname "$0")"
for project in 001_Kundendisplay/tests 001_Kundendisplay/example 002_SBtoFENBENIX/tests 002_SBtoFENBENIX/example; do
    dotnet build "$project"
done
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
# -noshadow keeps the test assemblies where they are, beside the libWormAPI.so they load. The
# tests run in the registers' German time zone, so local time and UTC differ.
TZ=Europe/Berlin xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    001_Kundendisplay/tests/bin/Debug/net48/KundendisplayTests.dll \
    002_SBtoFENBENIX/tests/bin/Debug/net48/SBtoFENBENIXTests.dll -noshadow
