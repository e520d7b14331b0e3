#!/bin/bash
# Installs what is missing, builds every part and runs the tests under Mono and a virtual display.
set -e
cd "$(dirname "$0")/.."
need=""
for p in mono-devel libmono-system-windows-forms4.0-cil xvfb xauth socat; do
  dpkg -s $p >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
dotnet build pelrito.sln -nologo -v q
home=$(mktemp -d)
set +e
HOME=$home MONO_IOMAP=all xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
  bin/Tests.dll -noshadow -parallel none -xml "$home/results.xml"
rc=$?
python3 - "$home/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find('assembly')
t, f, e = int(a.get('total')), int(a.get('failed')), int(a.get('errors'))
print(f"{t - f - int(a.get('skipped'))} passed, {f + e} failed")
PY
rm -rf "$home"
exit $rc
