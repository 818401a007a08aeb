#!/usr/bin/env bash
# Builds the plug-ins, the stand-ins and the tests, registers the console stand-in, and runs the
# tests under Mono and Xvfb (the sheet set creator opens windows).
set -e
cd "$(dirname "$0")/.."
dotnet build tests/Tests.vbproj -nologo -v q
export MONO_IOMAP=all
mono stubs/AcCoreConsole/bin/Debug/net48/accoreconsole.exe /register
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: *//')
runner=$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
set +e
xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow -parallel none | tee tests/out.log
status=${PIPESTATUS[0]}
grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' tests/out.log |
  awk -F'[:,] *' '{ printf "%d passed, %d failed, %d skipped\n", $2 - $4 - $6 - $8, $4 + $6, $8 }'
rm -f tests/out.log
exit $status
