#!/usr/bin/env bash
# Serves the site on 127.0.0.1: Mono's ASP.NET (fastcgi-mono-server4), the stand-in for IIS,
# behind nginx. Ctrl-C or SIGTERM stops both.
# Usage: start.sh [site folder] [port] [FastCGI port]   (defaults: src, 8080, port + 1)
set -eu
site=$(cd "${1:-$(dirname "$0")/src}" && pwd)
port=${2:-8080}
fastcgi=${3:-$((port + 1))}
conf=$(mktemp -d)
cat > "$conf/nginx.conf" <<CONF
daemon off;
user $(id -un) $(id -gn);
pid $conf/nginx.pid;
error_log stderr;
events {}
http {
    access_log off;
    client_body_temp_path $conf/body;
    fastcgi_temp_path $conf/fastcgi;
    server {
        listen 127.0.0.1:$port;
        root $site;
        # As under IIS, these folders are never served.
        location ~* ^/(bin|App_Data)/ { return 404; }
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$fastcgi;
        }
    }
}
CONF
# The page joins paths with backslashes.
MONO_IOMAP=all fastcgi-mono-server4 --applications=/:"$site" --socket=tcp:127.0.0.1:$fastcgi &
mono=$!
nginx -c "$conf/nginx.conf" -p "$conf" &
web=$!
trap 'kill $mono $web 2>/dev/null; wait; rm -rf "$conf"' EXIT
trap 'exit 0' INT TERM
wait -n
