#!/usr/bin/env bash
# Builds and starts the site on 127.0.0.1, port $1 (8080 unless told another): Mono's FastCGI
# server on the next port, behind nginx. Ctrl-C stops both.
set -e
cd "$(dirname "$0")"
port=${1:-8080}
command -v fastcgi-mono-server4 >/dev/null && command -v nginx >/dev/null || {
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel mono-fastcgi-server4 nginx-light
}
npm ci && npm run build
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log stderr;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$port;
        root $PWD;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$((port + 1));
        }
    }
}
CONF
fastcgi-mono-server4 /applications=/:$PWD /socket=tcp:127.0.0.1:$((port + 1)) &
trap "kill $!" EXIT
nginx -c "$run/nginx.conf"
