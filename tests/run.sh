#!/bin/bash
# Builds the whole solution into install/ and runs every test under Mono on a virtual display,
# with the stand-in servers (stubs/Servers) as the proxy the player reaches its servers through.
# Needs the Debian packages that .ci/run installs, and root for the stand-ins' certificate.
cd "$(dirname "$0")/.."
dotnet build izyPlayer.sln -nologo -v q || exit 1
sh stubs/Servers/setup.sh || exit 1
(cd stubs/Servers && exec mono bin/Debug/net48/Servers.exe) &
server=$!
trap 'kill $server' EXIT
export http_proxy=http://127.0.0.1:3128
export MONO_IOMAP=all
# The player starts izyPlayerPortableDevice.exe by its bare name; Windows looks beside the program.
export PATH="$PWD/install/program:$PATH"
xvfb-run -a -s "-screen 0 1280x1024x24" \
  mono install/tests/xunit.console.exe install/tests/Tests.dll -noappdomain "$@"
