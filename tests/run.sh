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
rm -f resultados*.xml
# One virtual display for the whole run when there is none.
if [ -z "${DISPLAY:-}" ]; then
    n=90; while [ -e /tmp/.X$n-lock ] || [ -e /tmp/.X11-unix/X$n ]; do n=$((n + 1)); done
    Xvfb :$n -screen 0 1280x1024x24 -nolisten tcp -noreset >/dev/null 2>&1 &
    xvfb=$!
    trap 'kill $xvfb 2>/dev/null' EXIT
    for i in $(seq 100); do [ -e /tmp/.X11-unix/X$n ] && break; sleep 0.1; done
    export DISPLAY=:$n
fi
# Each test class runs in a process of its own: the program keeps its session and its forms in shared state.
clases=$(sed -n 's/^Public Class \([A-Za-z]*Tests\)$/\1/p' *.vb)
if [ "${1:-}" = -class ]; then clases=${2##*.}; shift 2; fi
for clase in $clases; do
    timeout 900 mono "$consola" bin/Debug/net48/SistemaAdministrativo.Tests.dll -parallel none -noshadow \
        -class "SistemaAdministrativo.Tests.$clase" -xml "resultados-$clase.xml" "$@"
done
CLASES="$clases" python3 - <<'PY'
import os, sys, xml.etree.ElementTree as ET
p = f = 0
for clase in os.environ["CLASES"].split():
    nombre = f"resultados-{clase}.xml"
    try:
        for x in ET.parse(nombre).getroot().iter("assembly"):
            p += int(x.get("passed", 0)); f += int(x.get("failed", 0)) + int(x.get("errors", 0))
    except Exception:
        f += 1
print(f"{p} passed, {f} failed")
sys.exit(1 if f or not p else 0)
PY
