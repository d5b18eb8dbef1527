#!/usr/bin/env bash
# Starts the SQL Server stand-in (see Program.cs): a PostgreSQL 15 cluster of its own on 127.0.0.1:55432
# (data in /tmp/lora-suite-pg, logs beside it in /tmp/lora-suite-*.log), the databases talvitradata/talvitradata_arch loaded from db/ when absent,
# and the TDS stand-in on 127.0.0.1:1433. Idempotent: returns at once when 1433 already answers.
set -e
here=$(cd "$(dirname "$0")" && pwd); root=$(cd "$here/../.." && pwd)
pgdir=/tmp/lora-suite-pg; pgbin=/usr/lib/postgresql/15/bin
export PGHOST=127.0.0.1 PGPORT=55432 PGUSER=postgres
answers() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
answers 1433 && exit 0
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
if [ ! -f $pgdir/PG_VERSION ]; then
  mkdir -p $pgdir; [ "$(id -u)" = 0 ] && chown postgres $pgdir
  as_pg $pgbin/initdb -D $pgdir -U postgres -A trust -E UTF8 --locale=C.UTF-8 >/dev/null
fi
if ! answers 55432; then
  as_pg $pgbin/pg_ctl -D $pgdir -l /tmp/lora-suite-pg.log -w -o "-p 55432 -k /tmp -c listen_addresses=127.0.0.1" start >/dev/null
fi
# (re)load the databases when they are missing or db/ changed since they were loaded
sum=$(cat "$root"/db/*.sql "$root"/db/arch/*.sql "$root/db/load.sh" 2>/dev/null | md5sum | cut -d' ' -f1)
if [ -z "$(psql -tAc "select 1 from pg_database where datname='talvitradata'" postgres)" ] || [ "$(cat $pgdir/db-loaded.sum 2>/dev/null)" != "$sum" ]; then
  for d in talvitradata talvitradata_arch; do dropdb --if-exists --force $d; done
  if ! "$root/db/load.sh" talvitradata talvitradata_arch; then
    for d in talvitradata talvitradata_arch; do dropdb --if-exists --force $d; done; exit 1
  fi
  echo "$sum" >$pgdir/db-loaded.sum
fi
out=$here/bin/out
if [ ! -f $out/SqlServerStandIn.dll ] || [ -n "$(find $here -maxdepth 1 -name '*.cs' -newer $out/SqlServerStandIn.dll)" ]; then
  dotnet publish "$here/SqlServerStandIn.csproj" -c Release -o $out >/tmp/lora-suite-sqlserver-build.log 2>&1 || { cat /tmp/lora-suite-sqlserver-build.log; exit 1; }
fi
nohup dotnet $out/SqlServerStandIn.dll 1433 "Host=127.0.0.1;Port=55432;Username=postgres" "$root/db" /tmp/lora-suite-sqlserver.pid >/tmp/lora-suite-sqlserver.log 2>&1 &
for i in $(seq 60); do answers 1433 && exit 0; sleep 0.5; done
echo "SQL Server stand-in did not start; see /tmp/lora-suite-sqlserver.log" >&2; exit 1
