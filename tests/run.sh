#!/usr/bin/env bash
# Builds the program, its stand-ins and the tests, makes the sample data beside them and runs
# the tests with xunit's console runner under Mono, in Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/Tests.vbproj -c Release
out=tests/bin/Release/net48
bash stubs/sample/make-sample.sh "$out/sample"
cd "$out"
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x900x24" mono xunit.console.exe Tests.dll -noshadow -parallel none
