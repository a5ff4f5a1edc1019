#!/usr/bin/env bash
# Builds every part and runs all tests under Mono and Xvfb: the C# tests, then the VB tests
# (each against its own build of the device stand-in, so in its own process).
set -uo pipefail
cd "$(dirname "$0")"
dotnet build VisionKitDemos.slnx -nologo -v q || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
status=0
for tests in tests/CSharp/bin/Debug/VisionKitDemos.Tests.dll tests/VB/bin/Debug/VisionKitApiVB.Tests.dll; do
  [ -f "$tests" ] || continue
  (cd "$(dirname "$tests")" && xvfb-run -a mono "$runner" "$(basename "$tests")" -noappdomain -parallel none) || status=1
done
exit $status
