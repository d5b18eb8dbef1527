#!/usr/bin/env bash
# Stops the gateway REST stand-in started by start.sh.
state=${GATEWAY_STATE:-/tmp/lora-suite/gateway}
[ -f "$state/gateway.pid" ] && kill "$(cat "$state/gateway.pid")" 2>/dev/null; rm -f "$state/gateway.pid"
