#!/usr/bin/env bash
# Builds both parts and serves them with the document-library stand-in on 127.0.0.1:PORT (default 8080):
# Mono's FastCGI server behind nginx, on a web root put together in a temporary folder, so the
# tracked files stay as they are. Runs until stopped (Ctrl-C or SIGTERM), then removes that folder.
set -euo pipefail
repo=$(cd "$(dirname "$0")" && pwd)
port=${1:-8080}
fcgi=$((port + 1))
for project in 001_ScandAllSPSService/src/App.vbproj 002_ScandAllWPS/example/Example.vbproj; do
  dotnet build "$repo/$project" -c Release -nologo -v q -nodeReuse:false -p:UseSharedCompilation=false >&2
done
run=$(mktemp -d)
web=$run/web
service=$repo/001_ScandAllSPSService/src
example=$repo/002_ScandAllWPS/example
mkdir -p "$web/bin" "$web/MySite" "$run/tmp"
cp "$service/Global.asax" "$service/web.config" "$web/"
for folder in ScandAllSPSService ScandAllConnService; do
  mkdir -p "$web/$folder" && cp "$service/$folder/ScandAllConnService.asmx" "$web/$folder/"
done
cp -r "$example/Default.aspx" "$example/SSMessage.aspx" "$example/images" "$repo/002_ScandAllWPS/src/wpresources" "$web/"
cp "$example/Default.aspx" "$web/MySite/"
cp "$service"/bin/Release/net48/*.dll "$web/bin/" && cp "$example"/bin/Release/net48/*.dll "$web/bin/"
export LIBRARY_STANDIN_ROOT=${LIBRARY_STANDIN_ROOT:-$web/App_Data/Documents}
mkdir -p "$LIBRARY_STANDIN_ROOT/Shared Documents"
export MONO_IOMAP=all
cat > "$run/nginx.conf" <<EOF
daemon off;
user root;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_max_body_size 100m;
  client_body_temp_path $run/tmp;
  server {
    listen 127.0.0.1:$port;
    root $web;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$fcgi;
    }
  }
}
EOF
fastcgi-mono-server4 /applications=/:"$web" /socket=tcp:127.0.0.1:$fcgi > "$run/fastcgi.log" 2>&1 &
fastcgi_pid=$!
nginx -p "$run" -c "$run/nginx.conf" &
nginx_pid=$!
trap 'kill $fastcgi_pid $nginx_pid 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
base=http://127.0.0.1:$port
cat <<EOF
web root: $web
documents: $LIBRARY_STANDIN_ROOT
service (older): $base/ScandAllSPSService/ScandAllConnService.asmx
service (newer): $base/ScandAllConnService/ScandAllConnService.asmx
scan web part page: $base/Default.aspx (and $base/MySite/Default.aspx)
message box example: $base/SSMessage.aspx
EOF
wait
