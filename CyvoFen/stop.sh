#!/usr/bin/env bash
# Stops what start.sh started (nginx, fastcgi-mono-server4, the SQL Server stand-in), by the process
# ids it recorded in PORTAL_DATA (default CyvoFen/run), and waits until they have ended.
HERE="$(cd "$(dirname "$0")" && pwd)"
DATA="${PORTAL_DATA:-$HERE/run}"
for name in nginx fastcgi sqlserver; do
    if [ -f "$DATA/$name.pid" ]; then
        pid="$(cat "$DATA/$name.pid")"
        kill "$pid" 2>/dev/null || true
        for _ in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
        rm -f "$DATA/$name.pid"
    fi
done
