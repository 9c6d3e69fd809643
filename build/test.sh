#!/usr/bin/env bash
# The README's test command: builds every project of All.slnx, then runs every test assembly under Mono (xunit.console)
# in a virtual display, one assembly at a time, and prints the closing line "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
export XDG_CONFIG_HOME="$(mktemp -d)" XDG_DATA_HOME="$(mktemp -d)"
# the registry keys that tests write go to a registry of their own, not the machine's
export MONO_REGISTRY_PATH="$(mktemp -d)"
dotnet build All.slnx -nologo -v:q -clp:ErrorsOnly
XUNIT=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
OUT=TestResults; rm -rf "$OUT"; mkdir -p "$OUT"
rc=0
for dll in tests/*/bin/Debug/*Tests.dll; do
  name=$(basename "$dll" .dll)
  # Mono's type loader now and then aborts the runner itself ("Recursive type definition"); such a run left no
  # result file, and is run once more.
  for try in 1 2; do
    xvfb-run -a -s "-screen 0 1280x1024x24" mono "$XUNIT" "$dll" -nologo -noshadow -parallel none \
        -notrait Needs=PresentationFramework -xml "$OUT/$name.xml" || true
    [ -s "$OUT/$name.xml" ] && break
  done
done
python3 - "$OUT" "$(ls tests/*/bin/Debug/*Tests.dll | wc -l)" <<'PY' || rc=1
import sys, glob, xml.etree.ElementTree as ET
out, expected = sys.argv[1], int(sys.argv[2]); p = f = s = 0; files = glob.glob(out + "/*.xml")
for x in files:
    for a in ET.parse(x).getroot().iter("assembly"):
        p += int(a.get("passed")); f += int(a.get("failed")) + int(a.get("errors", 0)); s += int(a.get("skipped"))
f += expected - len(files)   # an assembly whose runner crashed twice counts as a failure
print(f"{p} passed, {f} failed, {s} skipped")
sys.exit(1 if f else 0)
PY
exit $rc
