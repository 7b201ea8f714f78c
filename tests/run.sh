#!/usr/bin/env bash
# The README's test command: builds the native stand-ins, the program, the stubs program and the
# tests, then runs the xunit tests under Mono on a private Xvfb display.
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
xvfb-run -a -s "-screen 0 1280x800x24" mono "$runner" tests/bin/Debug/net48/ElleFen.Tests.dll -noshadow -parallel none "$@"
