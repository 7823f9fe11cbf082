#!/bin/bash
# Builds the whole solution into install/ and runs every test under Mono on a virtual display.
# Needs the Debian packages that .ci/run installs.
cd "$(dirname "$0")/.."
dotnet build izyPlayer.sln -nologo -v q || exit 1
export MONO_IOMAP=all
xvfb-run -a -s "-screen 0 1280x1024x24" \
  mono install/tests/xunit.console.exe install/tests/Tests.dll -noappdomain
