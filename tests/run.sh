#!/bin/bash
# Builds the whole solution into install/ and runs every test under Mono on a virtual display.
# Needs the Debian packages that .ci/run installs.
cd "$(dirname "$0")/.."
dotnet build izyPlayer.sln -nologo -v q || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
export MONO_IOMAP=all
xvfb-run -a -s "-screen 0 1280x1024x24" \
  mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Tests.dll -noappdomain
