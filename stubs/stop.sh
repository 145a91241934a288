#!/bin/bash
# Stops the stand-ins that start.sh started (by the pids it wrote); used when running/testing here, not part of the program.
STUBS_DIR=${STUBS_DIR:-/tmp/wisp-stubs}
for archivo in "$STUBS_DIR"/*.pid; do
    [ -f "$archivo" ] || continue
    pid=$(cat "$archivo")
    kill "$pid" 2>/dev/null && echo "detenido $(basename "$archivo" .pid) ($pid)"
    rm -f "$archivo"
done
