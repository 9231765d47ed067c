#!/usr/bin/env bash
# Builds the examples and runs one, with a display from Xvfb (a Chart is a Control):
# examples/run.sh buttons [out.png] | settings [file] | cdat | download <folder> <url>... | register
set -e
cd "$(dirname "$0")/.."
dotnet build examples/Examples.vbproj -nologo -v q > /dev/null
mkdir -p run
exec xvfb-run -a mono examples/bin/Debug/net48/Examples.exe "$@"
