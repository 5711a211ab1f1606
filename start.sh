#!/usr/bin/env bash
# Builds the site and the SQL Server stand-in (stubs/SqlServer), then serves the site on
# 127.0.0.1: the stand-in loads src/App_Data/schema.sql and then each data script given here.
# Usage: ./start.sh [data.sql ...]    Ports: SITE_PORT (8080), FASTCGI_PORT (9000); the database
# port is the one in src/Web.config (14330). DB_FILE names the stand-in's SQLite file (a new one
# in a temporary folder by default); it is made anew on each start.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
site_port=${SITE_PORT:-8080}
fastcgi_port=${FASTCGI_PORT:-9000}
db_port=$(grep -o '127.0.0.1,[0-9]*' "$root/src/Web.config" | cut -d, -f2)
scripts=("$root/src/App_Data/schema.sql")
for f in "$@"; do scripts+=("$(readlink -f "$f")"); done

dotnet build "$root/src/App.vbproj" -nologo -v q
dotnet build "$root/stubs/SqlServer/SqlServer.vbproj" -c Release -nologo -v q -o "$root/stubs/SqlServer/bin/out"

work=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$work"' EXIT
db_file=${DB_FILE:-$work/register.db}
rm -f "$db_file"
dotnet "$root/stubs/SqlServer/bin/out/SqlServer.dll" "$db_file" "$db_port" "${scripts[@]}" &

fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:"$fastcgi_port" &

mkdir -p "$work/nginx"
cat > "$work/nginx/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $work/nginx/nginx.pid;
error_log $work/nginx/error.log;
events { worker_connections 64; }
http {
    access_log off;
    client_body_temp_path $work/nginx/body;
    fastcgi_temp_path $work/nginx/fastcgi;
    proxy_temp_path $work/nginx/proxy;
    uwsgi_temp_path $work/nginx/uwsgi;
    scgi_temp_path $work/nginx/scgi;
    server {
        listen 127.0.0.1:$site_port;
        root $root/src;
        index Default.aspx;
        location / {
            fastcgi_pass 127.0.0.1:$fastcgi_port;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
        }
    }
}
CONF
nginx -c "$work/nginx/nginx.conf" -g 'daemon off;' &
echo "The site: http://127.0.0.1:$site_port/"
wait
