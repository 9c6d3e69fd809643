#!/usr/bin/env bash
# The README's test command: builds every project of All.slnx, then runs every test assembly under Mono (xunit.console)
# in a virtual display, and prints the closing line "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
export XDG_CONFIG_HOME="$(mktemp -d)" XDG_DATA_HOME="$(mktemp -d)"
dotnet build All.slnx -nologo -v:q -clp:ErrorsOnly
XUNIT=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mapfile -t DLLS < <(ls tests/*/bin/Debug/*Tests.dll)
rc=0
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$XUNIT" "${DLLS[@]}" -nologo -noshadow \
    -notrait Needs=PresentationFramework -xml TestResults.xml || rc=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
r = ET.parse("TestResults.xml").getroot(); p = f = s = 0
for a in r.iter("assembly"):
    p += int(a.get("passed")); f += int(a.get("failed")) + int(a.get("errors", 0)); s += int(a.get("skipped"))
print(f"{p} passed, {f} failed, {s} skipped")
PY
exit $rc
