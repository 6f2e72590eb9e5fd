#!/usr/bin/env bash
# Builds the site, the stand-ins and the tests, then runs the tests (xunit console under Mono).
set -eu
cd "$(dirname "$0")/.."
dotnet build src/VelsaVel.vbproj -nologo -v q
dotnet build tests/VelsaVel.Tests.vbproj -nologo -v q
RUNNER=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
set +e
MONO_IOMAP=all mono "$RUNNER" tests/bin/VelsaVel.Tests.dll -noappdomain -parallel none | tee /tmp/velsavel-tests.log
rc=${PIPESTATUS[0]}
set -e
# The closing line in the plain form: N passed, N failed.
awk '/Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+/ {
  gsub(",", ""); for (i = 1; i <= NF; i++) { if ($i == "Total:") t = $(i+1); if ($i == "Errors:") e = $(i+1); if ($i == "Failed:") f = $(i+1); if ($i == "Skipped:") s = $(i+1) }
  printf "%d passed, %d failed, %d skipped\n", t - f - s, f + e, s }' /tmp/velsavel-tests.log | tail -1
exit $rc
