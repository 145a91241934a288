#!/bin/bash
# Builds the program and its tests, then runs the tests under Mono (in Xvfb when there is no display).
# Needs MariaDB on 127.0.0.1:3306 (WISP_DB_USER / WISP_DB_PASS, default wisp / wisp) and the stand-ins of
# stubs/, both started by servicios.sh.
set -u
cd "$(dirname "$0")"
dotnet build -nologo -v q SistemaAdministrativo.Tests.vbproj || { echo "0 passed, 1 failed"; exit 1; }
consola=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
export PATH="$PWD/../stubs/bin:$PATH"
# The label printer stand-in, where Mono looks for winspool.drv.
[ -f "${STUBS_DIR:-/tmp/wisp-stubs}/libwinspool.so" ] && cp "${STUBS_DIR:-/tmp/wisp-stubs}/libwinspool.so" bin/Debug/net48/libwinspool.drv.so
rm -f resultados.xml
pre=(); [ -z "${DISPLAY:-}" ] && pre=(xvfb-run -a -s "-screen 0 1280x1024x24")
"${pre[@]}" mono "$consola" bin/Debug/net48/SistemaAdministrativo.Tests.dll -parallel none -noshadow -xml resultados.xml "$@"
python3 - <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    r = ET.parse("resultados.xml").getroot()
    a = [x for x in r.iter("assembly")]
    p = sum(int(x.get("passed", 0)) for x in a); f = sum(int(x.get("failed", 0)) + int(x.get("errors", 0)) for x in a)
except Exception:
    p, f = 0, 1
print(f"{p} passed, {f} failed")
sys.exit(1 if f or not p else 0)
PY
