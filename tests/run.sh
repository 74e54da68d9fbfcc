#!/usr/bin/env bash
# Builds the module, its stand-ins and the example host, then runs the tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
for p in stubs/Stubs.vbproj src/App.vbproj stubs/Excel/ExcelStub.vbproj stubs/ClaimService/ClaimService.vbproj example/Example.vbproj tests/Tests.vbproj; do
  [ -f "$p" ] && dotnet build "$p" -v q -clp:NoSummary -nologo
done
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export MONO_IOMAP=all
set +e
xvfb-run -a mono "$runner" tests/bin/Debug/net48/SaveAsPDFPro.Tests.dll -parallel none -noshadow | tee /tmp/xunit-out.txt
rc=${PIPESTATUS[0]}
set -e
awk '/Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+/ { gsub(",", ""); t=$3; e=$5; f=$7; s=$9; printf "%d passed, %d failed, %d skipped\n", t-f-e-s, f+e, s }' /tmp/xunit-out.txt
exit $rc
