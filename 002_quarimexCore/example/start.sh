#!/usr/bin/env bash
# Builds the example and serves it on 127.0.0.1:$PORT (8080 by default) with ASP.NET's host from
# Debian's packages: nginx in front of mono-fastcgi-server4 on 127.0.0.1:$FASTCGI_PORT.
set -euo pipefail
cd "$(dirname "$0")"
PORT=${PORT:-8080} FASTCGI_PORT=${FASTCGI_PORT:-9000}
dir=$(pwd) run=/tmp/quarimex-example
dotnet build Example.vbproj -v q -nologo
mkdir -p App_Data "$run"
cat > "$run/nginx.conf" <<CONF
daemon off;
worker_processes 1;
pid $run/nginx.pid;
error_log stderr;
events {}
http {
    access_log off;
    client_body_temp_path $run/body;
    fastcgi_temp_path $run/fastcgi;
    server {
        listen 127.0.0.1:$PORT;
        root $dir;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_param HTTPS off;
            fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
        }
    }
}
CONF
fastcgi-mono-server4 /applications=/:"$dir" /socket=tcp:127.0.0.1:"$FASTCGI_PORT" & fastcgi=$!
trap 'kill $fastcgi 2>/dev/null || true' EXIT
echo "example: http://127.0.0.1:$PORT/example.axd"
nginx -c "$run/nginx.conf"
