#!/usr/bin/env bash
# Starts the portal on 127.0.0.1: the SQL Server stand-in with the portal's databases (created and
# seeded from the scripts in sql/ on first start), fastcgi-mono-server4 with the site and nginx in
# front of it; builds first when the site's bin is missing or older than the sources.
# Settings (environment, with defaults): PORTAL_HTTP_PORT (8080), PORTAL_FASTCGI_PORT (9000),
# PORTAL_SQL_PORT (14330), PORTAL_DATA (CyvoFen/run: databases, logs, pids),
# PORTAL_SITE (CyvoFen/site). Stop with stop.sh (same settings).
set -euo pipefail
HERE="$(cd "$(dirname "$0")" && pwd)"
ROOT="$(dirname "$HERE")"
HTTP_PORT="${PORTAL_HTTP_PORT:-8080}"
FASTCGI_PORT="${PORTAL_FASTCGI_PORT:-9000}"
SQL_PORT="${PORTAL_SQL_PORT:-14330}"
DATA="$(mkdir -p "${PORTAL_DATA:-$HERE/run}" && cd "${PORTAL_DATA:-$HERE/run}" && pwd)"
SITE="$(cd "${PORTAL_SITE:-$HERE/site}" && pwd)"
STANDIN="$ROOT/stubs/SqlServer/bin/Debug/SqlServer.exe"
RUNSQL="$HERE/tools/RunSql/bin/Debug/RunSql.exe"

wait_port() { # port, pid, name: waits until the process pid listens on 127.0.0.1:port (not some other process)
    for _ in $(seq 1 150); do
        ss -Hltnp "sport = :$1" | grep -q "pid=$2," && return 0
        sleep 0.2
    done
    echo "$3 did not start on port $1 (logs in $DATA)" >&2
    exit 1
}

# Build when needed: no build yet, or sources newer than the stamp the build leaves in the site's bin.
if [ ! -f "$HERE/site/bin/.built" ] || [ -n "$(find "$ROOT" \( -name obj -o -name bin -o -path "$ROOT/Tests" \) -prune -o \( -name '*.vb' -o -name '*.vbproj' \) -newer "$HERE/site/bin/.built" -print -quit)" ]; then
    (cd "$ROOT" && dotnet build BackEnd.sln -nologo -v q) >&2
fi
[ "$SITE" = "$HERE/site" ] || cp "$HERE"/site/bin/*.dll "$SITE/bin/"

# The SQL Server stand-in, then the databases.
mkdir -p "$DATA/databases" "$DATA/nginx"
mono "$STANDIN" "$SQL_PORT" "$DATA/databases" >"$DATA/sqlserver.log" 2>&1 &
echo $! >"$DATA/sqlserver.pid"
wait_port "$SQL_PORT" $! "The SQL Server stand-in"
create_db() { # database, scripts...
    local db="$1"; shift
    [ -f "$DATA/databases/$db.created" ] && return 0
    mono "$RUNSQL" "server=127.0.0.1,$SQL_PORT;uid=sa;pwd=portal;" "$db" "$@" >&2
    touch "$DATA/databases/$db.created"
}
create_db recipe.portal "$HERE/sql/RecipePortalSchema.sql" "$HERE/sql/RecipePortalData.sql"
create_db cyvofen "$HERE/sql/CyvoFenSchema.sql"
create_db recipe.system "$ROOT/CyvoFen.Recipe.DataObjects/sql/RecipeSystemSchema.sql" "$ROOT/CyvoFen.Recipe.DataObjects/sql/CyvoFen_Recipe_Update.sql"

# web.config points every connection at the stand-in's port.
sed -i -E "s/server=127\.0\.0\.1,[0-9]+;/server=127.0.0.1,$SQL_PORT;/g" "$SITE/web.config"

# The site under fastcgi-mono-server4, with nginx in front (nginx never serves bin/).
MONO_IOMAP=all fastcgi-mono-server4 "/applications=/:$SITE" "/socket=tcp:127.0.0.1:$FASTCGI_PORT" >"$DATA/fastcgi.log" 2>&1 &
echo $! >"$DATA/fastcgi.pid"
cat >"$DATA/nginx/nginx.conf" <<EOF
daemon off;
user $(id -un) $(id -gn);
pid $DATA/nginx/nginx.pid;
error_log $DATA/nginx/error.log;
events { worker_connections 64; }
http {
    include /etc/nginx/mime.types;
    access_log $DATA/nginx/access.log;
    client_body_temp_path $DATA/nginx; fastcgi_temp_path $DATA/nginx; proxy_temp_path $DATA/nginx;
    uwsgi_temp_path $DATA/nginx; scgi_temp_path $DATA/nginx;
    server {
        listen 127.0.0.1:$HTTP_PORT;
        root $SITE;
        charset utf-8;
        location ~* ^/(bin|app_data|app_code|obj)(/|\$) { return 404; }
        location ~* \.(css|js|gif|jpg|png|ico)\$ { try_files \$uri =404; }
        location / {
            fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
            fastcgi_index DesktopDefault.aspx;
            fastcgi_split_path_info ^(.+?\.(?:aspx|asmx|ashx|axd|svc))(/.*)\$;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO \$fastcgi_path_info;
        }
    }
}
EOF
nginx -c "$DATA/nginx/nginx.conf" -e "$DATA/nginx/error.log" >"$DATA/nginx/nginx.out" 2>&1 &
echo $! >"$DATA/nginx.pid"
wait_port "$FASTCGI_PORT" "$(cat "$DATA/fastcgi.pid")" "fastcgi-mono-server4"
wait_port "$HTTP_PORT" $! "nginx"
echo "http://127.0.0.1:$HTTP_PORT/"
