#!/usr/bin/env bash
# Serves an ASP.NET site folder (pages, web.config, bin/) under Mono:
# fastcgi-mono-server4 behind nginx on 127.0.0.1.
# Usage: bash serve.sh SITE_DIR [HTTP_PORT (8080)] [FASTCGI_PORT (HTTP_PORT + 1)]
set -eu
site=$(cd "$1" && pwd)
port=${2:-8080}
fcgi=${3:-$((port + 1))}
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run;
    proxy_temp_path $run;
    fastcgi_temp_path $run;
    uwsgi_temp_path $run;
    scgi_temp_path $run;
    server {
        listen 127.0.0.1:$port;
        root $site;
        location / {
            fastcgi_pass 127.0.0.1:$fcgi;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$site"/ /socket=tcp:127.0.0.1:"$fcgi" &
mono_pid=$!
nginx -c "$run/nginx.conf" -p "$run" &
nginx_pid=$!
trap 'kill $mono_pid $nginx_pid 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' TERM INT
echo "Serving $site on http://127.0.0.1:$port/"
wait
