#!/usr/bin/env bash
# Starts the gateway REST stand-in (gateway.py) on https://127.0.0.1:8443 unless it already answers.
# Makes a self-signed certificate for 127.0.0.1 once and makes it trusted for Mono (cert-sync --user).
set -e
here=$(cd "$(dirname "$0")" && pwd)
state=${GATEWAY_STATE:-/tmp/lora-suite/gateway}
mkdir -p "$state"
if [ ! -f "$state/cert.pem" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=127.0.0.1" -addext "subjectAltName=IP:127.0.0.1" \
    -keyout "$state/key.pem" -out "$state/cert.pem" 2>/dev/null
fi
cert-sync --quiet --user "$state/cert.pem" >/dev/null
if ! (exec 3<>/dev/tcp/127.0.0.1/${GATEWAY_PORT:-8443}) 2>/dev/null; then
  GATEWAY_STATE=$state setsid python3 "$here/gateway.py" "$state/cert.pem" "$state/key.pem" >>"$state/gateway.log" 2>&1 &
  echo $! >"$state/gateway.pid"
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/${GATEWAY_PORT:-8443}) 2>/dev/null && break; sleep 0.1; done
fi
