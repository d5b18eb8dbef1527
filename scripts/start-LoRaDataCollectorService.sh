#!/usr/bin/env bash
# LoRaDataCollectorService (011): installs the built service into its working folder and starts it with mono-service.
# ./start.sh LoRaDataCollectorService        start (returns once the service runs in the background)
# ./start.sh LoRaDataCollectorService stop   stop it
set -e
dir=${LORA_COLLECTOR_DIR:-/tmp/lora-suite/LoRaDataCollectorService}
lock="$dir/LoRaDataCollectorService.lock"
if [ "$1" = stop ]; then
  pid=$(cat "$lock" 2>/dev/null || true)
  [ -n "$pid" ] && kill "$pid" 2>/dev/null && while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
  rm -f "$lock"; exit 0
fi
bin="$SUITE_ROOT/011_LoRaDataCollectorService/src/bin/Debug/net48"
[ -f "$bin/LoRaDataCollectorService.exe" ] || dotnet build "$SUITE_ROOT/011_LoRaDataCollectorService/src/LoRaDataCollectorService.csproj" >/dev/null
mkdir -p "$dir/../DirectoryMonitorService/incoming"   # ImageFolder of LoRaDataCollectorService.exe.config: 001's incoming/
cp "$bin"/*.exe "$bin"/*.dll "$bin"/*.exe.config "$dir/"
[ -x "$SUITE_ROOT/stubs/sqlserver/start.sh" ] && "$SUITE_ROOT/stubs/sqlserver/start.sh"
cd "$dir"
mono-service -d:"$dir" -l:"$lock" "$dir/LoRaDataCollectorService.exe"
echo "LoRaDataCollectorService started in $dir (log: $dir/LoRaDataCollectorLog.txt)"
