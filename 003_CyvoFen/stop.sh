#!/usr/bin/env bash
# Stops what start.sh started (nginx, fastcgi-mono-server4, the SQL Server stand-in), by the process
# ids it recorded in PORTAL_DATA (default 003_CyvoFen/run).
HERE="$(cd "$(dirname "$0")" && pwd)"
DATA="${PORTAL_DATA:-$HERE/run}"
for name in nginx fastcgi sqlserver; do
    if [ -f "$DATA/$name.pid" ]; then
        kill "$(cat "$DATA/$name.pid")" 2>/dev/null || true
        rm -f "$DATA/$name.pid"
    fi
done
