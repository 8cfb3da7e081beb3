#!/usr/bin/env bash
# Serves one ASP.NET application folder on 127.0.0.1: fastcgi-mono-server4 (Mono's ASP.NET) behind an nginx
# of its own, whose configuration and files live in a new temporary folder (the system nginx is untouched).
# Usage: serve.sh NAME ROOT PORT. Runs until stopped (Ctrl+C or SIGTERM), then stops both servers.
set -eu
app="$1" root="$2" port="$3"
run="$(mktemp -d "${TMPDIR:-/tmp}/$app.XXXXXX")"
user=""
[ "$(id -u)" = 0 ] && user="user root;"
cat > "$run/nginx.conf" <<EOF
$user
daemon off;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/error.log;
events { worker_connections 64; }
http {
    access_log off;
    client_body_temp_path $run/body;
    fastcgi_temp_path $run/fastcgi;
    proxy_temp_path $run/proxy;
    uwsgi_temp_path $run/uwsgi;
    scgi_temp_path $run/scgi;
    server {
        listen 127.0.0.1:$port;
        root $root;
        location / {
            fastcgi_split_path_info ^(.+?\.(?:aspx|asmx|ashx|axd))(/.*)\$;
            fastcgi_pass unix:$run/fcgi.sock;
            fastcgi_param QUERY_STRING \$query_string;
            fastcgi_param REQUEST_METHOD \$request_method;
            fastcgi_param CONTENT_TYPE \$content_type;
            fastcgi_param CONTENT_LENGTH \$content_length;
            fastcgi_param SCRIPT_NAME \$fastcgi_script_name;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO \$fastcgi_path_info;
            fastcgi_param REQUEST_URI \$request_uri;
            fastcgi_param DOCUMENT_URI \$document_uri;
            fastcgi_param DOCUMENT_ROOT \$document_root;
            fastcgi_param SERVER_PROTOCOL \$server_protocol;
            fastcgi_param GATEWAY_INTERFACE CGI/1.1;
            fastcgi_param SERVER_SOFTWARE nginx/\$nginx_version;
            fastcgi_param REMOTE_ADDR \$remote_addr;
            fastcgi_param REMOTE_PORT \$remote_port;
            fastcgi_param SERVER_ADDR \$server_addr;
            fastcgi_param SERVER_PORT \$server_port;
            fastcgi_param SERVER_NAME \$server_name;
            fastcgi_param HTTP_AUTHORIZATION \$http_authorization;
        }
    }
}
EOF

pids=""
cleanup() { [ -z "$pids" ] || kill $pids 2>/dev/null || true; wait 2>/dev/null || true; rm -rf "$run"; }
trap cleanup EXIT
trap 'exit 143' INT TERM
fastcgi-mono-server4 /applications=/:"$root" /socket=unix:"$run/fcgi.sock" /printlog=false &
pids="$!"
nginx -p "$run" -c "$run/nginx.conf" &
pids="$pids $!"
echo "$app: http://127.0.0.1:$port/ (server files in $run)"
wait -n
