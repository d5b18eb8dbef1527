#!/usr/bin/env bash
# Stops what stubs/sqlserver/start.sh started: the TDS stand-in and the PostgreSQL cluster under /tmp/lora-suite-pg.
pgdir=/tmp/lora-suite-pg
if [ -f /tmp/lora-suite-sqlserver.pid ]; then
  pid=$(cat /tmp/lora-suite-sqlserver.pid); kill $pid 2>/dev/null
  for i in $(seq 20); do kill -0 $pid 2>/dev/null || break; sleep 0.2; done
  kill -9 $pid 2>/dev/null; rm -f /tmp/lora-suite-sqlserver.pid
fi
if [ -f $pgdir/postmaster.pid ]; then
  if [ "$(id -u)" = 0 ]; then runuser -u postgres -- /usr/lib/postgresql/15/bin/pg_ctl -D $pgdir -m fast stop >/dev/null
  else /usr/lib/postgresql/15/bin/pg_ctl -D $pgdir -m fast stop >/dev/null; fi
fi
exit 0
