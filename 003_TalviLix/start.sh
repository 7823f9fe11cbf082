#!/bin/bash
# Starts the player from the install tree (install/, made by the build): makes its database from
# the shipped schema when it is missing, starts the stand-in servers (stubs/Servers) as the proxy
# the player reaches its servers through, and runs the player on a virtual display. Run as root.
cd "$(dirname "$0")/.."
db=/usr/share/SolsaTix/izyPlayer/resources/solsatix.sqlite
[ -f "$db" ] || { mkdir -p "$(dirname "$db")" && sqlite3 "$db" < install/resources/solsatix.sql; } || exit 1
sh stubs/Servers/setup.sh || exit 1
(cd stubs/Servers && exec mono bin/Debug/net48/Servers.exe) &
server=$!
trap 'kill $server' EXIT
export http_proxy=http://127.0.0.1:3128 MONO_IOMAP=all
# The player starts izyPlayerPortableDevice.exe by its bare name; Windows looks beside the program.
export PATH="$PWD/install/program:$PATH"
# --page first: the page's stand-in (stubs/PageEngine) runs the player and sends it the requests read from standard input.
exe=TalviLix.exe; [ "$1" = "--page" ] && { exe=PageEngine.exe; shift; }
xvfb-run -a -s "-screen 0 1280x1024x24" mono install/program/$exe "$@"
