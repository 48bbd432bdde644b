#!/bin/sh
# Installs what is missing, builds every part and runs the tests in a loopback-only network namespace.
set -e
cd "$(dirname "$0")"
missing=""
for p in mono-complete xvfb xauth socat iproute2 gcc; do dpkg -s $p >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
gcc -shared -fPIC -o stubs/ptyshim.so stubs/ptyshim.c -ldl
for p in tests/Tests.vbproj 003_Rtcm/example/Example.vbproj; do dotnet build $p -nologo -v q; done
# The runner sits beside the programs, so their Application.StartupPath is that folder.
cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/* tests/bin/Debug/net48/
unshare -n sh -c "ip link set lo up && cd tests/bin/Debug/net48 && PATH=$PWD/stubs:\$PATH LANG=en_US.UTF-8 MONO_IOMAP=all LD_PRELOAD=$PWD/stubs/ptyshim.so xvfb-run -a mono --debug xunit.console.exe Tests.dll -noshadow $*"
