#!/usr/bin/env bash
# Serves the web pages on 127.0.0.1: Mono's FastCGI server behind nginx. Builds first, and makes
# the database from ZoneDial_DB_layer/src/ZoneDial.sql when it is missing.
# Settings (environment, with defaults): PORT (8080), FASTCGI_PORT (9000), WEB_ROOT (WebLink/src),
# RUN_DIR (.run: logs, nginx files, database), ZONEDIAL_DB (RUN_DIR/ZoneDial.db),
# CUSTOM_INVOICE_FILE (RUN_DIR/custom_invoice.txt).
set -eu
top=$(cd "$(dirname "$0")" && pwd)
web_root=${WEB_ROOT:-$top/WebLink/src}
port=${PORT:-8080}
fastcgi_port=${FASTCGI_PORT:-9000}
run_dir=${RUN_DIR:-$top/.run}
mkdir -p "$run_dir/tmp"
export ZONEDIAL_DB=${ZONEDIAL_DB:-$run_dir/ZoneDial.db}
export CUSTOM_INVOICE_FILE=${CUSTOM_INVOICE_FILE:-$run_dir/custom_invoice.txt}

dotnet build "$top/WebLink/src/WebLink.vbproj" -nologo -v q >"$run_dir/build.log" || { cat "$run_dir/build.log"; exit 1; }
[ -f "$ZONEDIAL_DB" ] || sqlite3 "$ZONEDIAL_DB" < "$top/ZoneDial_DB_layer/src/ZoneDial.sql"

cat > "$run_dir/nginx.conf" <<CONF
daemon off;
pid $run_dir/nginx.pid;
error_log $run_dir/nginx-error.log;
events {}
http {
    access_log $run_dir/nginx-access.log;
    client_body_temp_path $run_dir/tmp;
    fastcgi_temp_path $run_dir/tmp;
    server {
        listen 127.0.0.1:$port;
        root $web_root;
        location / {
            index PasswordReset.aspx;
            fastcgi_pass 127.0.0.1:$fastcgi_port;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF

trap 'kill $(jobs -p) 2>/dev/null' EXIT INT TERM
fastcgi-mono-server4 /applications=/:"$web_root"/ /socket=tcp:127.0.0.1:"$fastcgi_port" >"$run_dir/fastcgi.log" 2>&1 &
nginx -c "$run_dir/nginx.conf" -p "$run_dir" &
echo "http://127.0.0.1:$port/PasswordReset.aspx"
wait
