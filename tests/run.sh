#!/usr/bin/env bash
# The README's test command: builds the native stand-ins, the program, the stubs program and the
# tests, then runs the xunit tests under Mono on a private Xvfb display inside a network namespace.
set -eu
cd "$(dirname "$0")/.."
root=$(pwd)
bash stubs/native/build.sh
dotnet build -nologo -v q stubs/ElleFen.Stubs.vbproj
dotnet build -nologo -v q tests/ElleFen.Tests.vbproj
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3" -name xunit.console.exe | grep net472 | head -n 1)
export LD_LIBRARY_PATH="$root/stubs/native/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" MONO_IOMAP=all
export HOME="$(mktemp -d)"
unset XDG_DATA_HOME
# LAN discovery broadcasts and SSDP multicasts stay inside stubs/netns.sh's namespaces (needs root):
# the tests run in ellefen-app (loopback is up there), the LAN agent stand-in in ellefen-router
# (NetworkDiscoveryTests starts its own gateways there). One run at a time holds the namespaces.
exec 9>/tmp/ellefen-netns.lock
flock 9
agent=
trap '[ -z "$agent" ] || kill "$agent"; bash stubs/netns.sh down' EXIT
bash stubs/netns.sh up
ip netns exec ellefen-router mono stubs/bin/Debug/net48/ElleFen.Stubs.exe agent >"$HOME/agent.log" 2>&1 9>&- &
agent=$!
for i in $(seq 50); do grep -q listening "$HOME/agent.log" && break; sleep 0.2; done
# openbox manages the windows, so that minimising and maximising take effect as on a desktop.
ip netns exec ellefen-app xvfb-run -a -s "-screen 0 1280x800x24" sh -c 'openbox >/dev/null 2>&1 & sleep 1; exec mono "$@"' mono "$runner" tests/bin/Debug/net48/ElleFen.Tests.dll -noshadow -parallel none "$@" 9>&-
