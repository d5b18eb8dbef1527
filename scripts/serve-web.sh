#!/usr/bin/env bash
# Serves an ASP.NET site folder with fastcgi-mono-server4 behind nginx on 127.0.0.1 (shared/DESIGN.md "The web").
# scripts/serve-web.sh NAME SITE_FOLDER PORT [stop]   — runs in the background; the working folder is the site's parent.
set -e
name=$1; site=$2; port=$3; fcgi=$((port + 1000))
run=/tmp/lora-suite/run-$name; mkdir -p "$run"
[ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null || true
[ -f "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null || true
rm -f "$run/nginx.pid" "$run/fastcgi.pid"
[ "$4" = stop ] && exit 0
cat > "$run/nginx.conf" <<CONF
daemon on; pid $run/nginx.pid; error_log $run/nginx-error.log;
events {}
http {
  access_log $run/nginx-access.log;
  client_body_temp_path $run/body; fastcgi_temp_path $run/fastcgi; proxy_temp_path $run/proxy;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$fcgi;
    }
  }
}
CONF
cd "$site/.."
nohup fastcgi-mono-server4 --applications=/:"$site" --socket=tcp:127.0.0.1:$fcgi > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx.conf"
for i in $(seq 1 90); do [ "$(curl -s -o /dev/null -w "%{http_code}" "http://127.0.0.1:$port/")" != 502 ] && [ "$(curl -s -o /dev/null -w "%{http_code}" "http://127.0.0.1:$port/")" != 000 ] && break; sleep 1; done
echo "$name served on http://127.0.0.1:$port/ (logs in $run)"
