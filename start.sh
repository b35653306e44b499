#!/bin/bash
# Starts the site on 127.0.0.1: Mono's FastCGI server behind nginx.
# Usage: ./start.sh [PORT] [SITE_FOLDER]   (defaults: 8080 and src/; the FastCGI server takes PORT+1)
port=${1:-8080}
here=$(dirname "$(readlink -f "$0")")
site=$(readlink -f "${2:-$here/src}")
run=$(mktemp -d)
export PATH="$here/stubs:$PATH"

cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$port;
        root $site;
        index Default.aspx;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$((port + 1));
        }
    }
}
CONF

fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$((port + 1)) &
nginx -c "$run/nginx.conf" &
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
trap exit INT TERM
echo "Open http://127.0.0.1:$port/Default.aspx"
wait
