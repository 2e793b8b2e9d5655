#!/usr/bin/env bash
# Stand-in for the ad, usage-ping and image servers: Debian's nginx-light serves
# stubs/server/www/<host>/<path> over TLS on 127.0.0.1:443 for the three hosts the code names, and
# logs every request to .server/access.log. Makes a CA and a certificate for the names (once a
# folder), trusts the CA (Mono's store too, through update-ca-certificates), maps the names to
# 127.0.0.1 in /etc/hosts (once) and starts nginx (once). Needs root.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
run="$here/../../.server"
hosts="ads.vendor.example www.brarevex.example www.imagehost.example"
mkdir -p "$run"
run="$(cd "$run" && pwd)"
if ! command -v nginx >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq nginx-light >/dev/null
fi
if [ ! -f "$run/server.crt" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=EZFormat stand-in CA $(date +%s%N)" \
    -keyout "$run/ca.key" -out "$run/ca.crt" 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=ads.vendor.example" \
    -keyout "$run/server.key" -out "$run/server.csr" 2>/dev/null
  printf 'subjectAltName=DNS:%s\n' ${hosts// /,DNS:} > "$run/san.ext"
  openssl x509 -req -in "$run/server.csr" -CA "$run/ca.crt" -CAkey "$run/ca.key" -CAcreateserial \
    -days 3650 -extfile "$run/san.ext" -out "$run/server.crt" 2>/dev/null
fi
if ! cmp -s "$run/ca.crt" /usr/local/share/ca-certificates/ezformat-stand-in-ca.crt; then
  cp "$run/ca.crt" /usr/local/share/ca-certificates/ezformat-stand-in-ca.crt
  update-ca-certificates >/dev/null 2>&1
fi
grep -q "ads.vendor.example" /etc/hosts || echo "127.0.0.1 $hosts" >> /etc/hosts
cat > "$run/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/error.log;
events { worker_connections 64; }
http {
  access_log $run/access.log;
  types { image/png png; text/plain txt; }
  charset utf-8;
  server {
    listen 127.0.0.1:443 ssl;
    server_name $hosts;
    ssl_certificate $run/server.crt;
    ssl_certificate_key $run/server.key;
    root $here/www/\$host;
  }
}
CONF
if [ -f "$run/nginx.pid" ] && kill -0 "$(cat "$run/nginx.pid")" 2>/dev/null; then
  nginx -c "$run/nginx.conf" -s reload
else
  # A stand-in started from another checkout holds the port: it gives way.
  pkill -f "nginx -c .*/\.server/nginx\.conf" 2>/dev/null && sleep 1
  nginx -c "$run/nginx.conf"
fi
