#!/usr/bin/env bash
# Builds the loader, the TIU stand-in and the tests, then runs the tests under Mono and Xvfb.
set -e
cd "$(dirname "$0")/.."
bash stubs/build.sh
dotnet build -nologo -v q tests/PelreVel0betaP.Tests.vbproj
out=tests/bin/Debug/net48
# The runner goes beside the tests, so that Application.StartupPath is their folder
cp "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/* $out/
set +e
# A fresh user profile, so that the settings saved start from none
MONO_IOMAP=all XDG_DATA_HOME=$(mktemp -d) timeout 1800 xvfb-run -a env LD_PRELOAD=$PWD/stubs/libptyfix.so \
  mono $out/xunit.console.exe $out/PelreVel0betaP.Tests.dll -noappdomain -parallel none | tee /tmp/xunit-$$.log
status=${PIPESTATUS[0]}
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' /tmp/xunit-$$.log |
  { read total errors failed skipped && echo "$((total - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"; }
exit $status
