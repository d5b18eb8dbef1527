#!/usr/bin/env bash
# Starts one program of the suite as its user would: ./start.sh <program> [arguments]
# Programs: see README.md. Each one's script is scripts/start-<program>.sh.
set -e
[ -n "$1" ] && [ -x "$(dirname "$0")/scripts/start-$1.sh" ] || { echo "usage: $0 <program> [args]; programs: $(cd "$(dirname "$0")/scripts" && ls start-*.sh | sed 's/start-//;s/\.sh//' | tr '\n' ' ')"; exit 2; }
. "$(dirname "$0")/scripts/env.sh"
prog=$1; shift
exec "$SUITE_ROOT/scripts/start-$prog.sh" "$@"
