#!/usr/bin/env bash
# Builds both parts and serves them until stopped: the web part's site at http://127.0.0.1/ and the
# connect web service at http://127.0.0.1/ConnectWebService/, through mono-fastcgi-server4 behind nginx.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
dotnet build "$root/ScandAll.slnx" -nologo -v quiet
# The SharePoint stand-in keeps the site's folders and files here (SiteFolder in the service's Web.config).
mkdir -p "$root/site"
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log stderr;
events {}
http {
  access_log off;
  client_max_body_size 64m;
  upstream mono {
    server 127.0.0.1:9081;
    keepalive 8;
  }
  server {
    listen 127.0.0.1:80;
    root $root/ScandAllWP2003/src;
    index Default.aspx;
    charset utf-8;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_keep_conn on;
      fastcgi_pass mono;
    }
  }
}
CONF
fastcgi-mono-server4 --applications="/:$root/ScandAllWP2003/src,/ConnectWebService:$root/ConnectWebService/src" --socket=tcp:127.0.0.1:9081 &
servers=$!
nginx -c "$run/nginx.conf" &
servers="$servers $!"
trap 'kill $servers 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
echo "Serving http://127.0.0.1/ and http://127.0.0.1/ConnectWebService/ConnectService.asmx (Ctrl-C stops)"
wait
