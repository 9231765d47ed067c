#!/usr/bin/env bash
# Builds every project of the solution and runs every test under Mono, with a display from Xvfb.
set -e
cd "$(dirname "$0")"
dotnet build CoffeeRoaster.sln
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
export MONO_IOMAP=all
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/VbTests/bin/Debug/net48/VbTests.dll tests/UpdaterTests/bin/Debug/net48/UpdaterTests.dll -parallel none -noappdomain
