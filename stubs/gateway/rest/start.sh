#!/usr/bin/env bash
# Starts the gateway REST stand-in (gateway.py) on https://127.0.0.1:8443 unless it already answers.
# Makes a self-signed certificate for 127.0.0.1 once (one for every port: Mono's store keeps one per subject) and
# makes it trusted for Mono (cert-sync --user).
set -e
here=$(cd "$(dirname "$0")" && pwd)
state=${GATEWAY_STATE:-/tmp/lora-suite/gateway}; certs=/tmp/lora-suite/gateway
mkdir -p "$state" "$certs"
if [ ! -f "$certs/cert.pem" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=127.0.0.1" -addext "subjectAltName=IP:127.0.0.1" \
    -keyout "$certs/key.pem" -out "$certs/cert.pem" 2>/dev/null
fi
cert-sync --quiet --user "$certs/cert.pem" >/dev/null
if ! (exec 3<>/dev/tcp/127.0.0.1/${GATEWAY_PORT:-8443}) 2>/dev/null; then
  GATEWAY_STATE=$state setsid python3 "$here/gateway.py" "$certs/cert.pem" "$certs/key.pem" >>"$state/gateway.log" 2>&1 &
  echo $! >"$state/gateway.pid"
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/${GATEWAY_PORT:-8443}) 2>/dev/null && break; sleep 0.1; done
fi
