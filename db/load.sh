#!/bin/bash
# Creates databases $1 (TALVITRAData) and $2 (TALVITRAData_Arch) and loads db/ into them; drops nothing.
set -e
cd "$(dirname "$0")"
export PGHOST=${PGHOST:-127.0.0.1} PGPORT=${PGPORT:-55432} PGUSER=${PGUSER:-postgres}
load() {
  createdb "$1"
  for f in "${@:2}"; do [ -f "$f" ] && psql -q -X -v ON_ERROR_STOP=1 -d "$1" -f "$f"; done
}
load "${1:-talvitradata}" 00_compat.sql [1-9]*.sql
load "${2:-talvitradata_arch}" 00_compat.sql arch/*.sql
