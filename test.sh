#!/bin/sh
# Installs what is missing, builds every part and runs the tests in loopback-only network and own process namespaces.
set -e
cd "$(dirname "$0")"
missing=""
for p in mono-complete xvfb xauth socat iproute2 gcc procps; do dpkg -s $p >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
rm -f tests/bin/Debug/net48/results.xml
gcc -shared -fPIC -o stubs/ptyshim.so stubs/ptyshim.c -ldl
for p in tests/Tests.vbproj 003_Rtcm/example/Example.vbproj; do dotnet build $p -nologo -v q; done
# The runner sits beside the programs, so their Application.StartupPath is that folder.
cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/* tests/bin/Debug/net48/
# Names the programs fix point at loopback inside the run's namespace.
printf '127.0.0.1 localhost %s products.igs-ip.net\n127.0.0.2 ip-service.example\n' "$(hostname)" > tests/bin/Debug/net48/hosts
# Its own process namespace too: the tests see only the processes of this run. Xvfb is let end
# before the namespace does, which would kill it before it removes its lock file.
unshare -n -m -p -f --mount-proc sh -c "mount --bind tests/bin/Debug/net48/hosts /etc/hosts && ip link set lo up && cd tests/bin/Debug/net48 && PATH=$PWD/stubs:\$PATH LANG=en_US.UTF-8 MONO_IOMAP=all LD_PRELOAD=$PWD/stubs/ptyshim.so timeout -k 10 900 xvfb-run -a mono --debug xunit.console.exe Tests.dll -noappdomain -xml results.xml $*; while pgrep -x Xvfb >/dev/null; do sleep 0.1; done" || true
# Mono may hang on its way out after the last test: the results file decides.
python3 - tests/bin/Debug/net48/results.xml <<'PY'
import sys, xml.etree.ElementTree as E
a = E.parse(sys.argv[1]).getroot().find("assembly")
t, f, e = (int(a.get(k)) for k in ("total", "failed", "errors"))
print(f"{int(a.get('passed'))} passed, {f + e} failed")
sys.exit(1 if f or e or not t else 0)
PY
