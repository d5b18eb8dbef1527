#!/usr/bin/env bash
# PelvaRen (012): builds its site folder (Global.asax, Web.config, Views, bin/) and serves it on 127.0.0.1:8081.
# The gateway health check reads the collector's log and the importer's config from their Windows paths. Under
# MONO_IOMAP, Mono maps those for reading and copying (C:/Program Files/...) but File/FileInfo.Exists takes the path
# as one literal file name, so both names are linked in the working folder /tmp/lora-suite/PelvaRen. The check logs in
# to each gateway it finds in the log at https://<ip>/api/: the gateway REST stand-in answers on 127.0.0.1:443.
# ./start.sh PelvaRen [stop]
set -e
src="$SUITE_ROOT/012_PelvaRen/src"; work=/tmp/lora-suite/PelvaRen; site=$work/site
[ "$1" = stop ] && exec "$SUITE_ROOT/scripts/serve-web.sh" PelvaRen "$site" 8081 stop
"$SUITE_ROOT/stubs/sqlserver/start.sh"
dotnet build "$src/PelvaRen.csproj" -v q -nologo > /dev/null
rm -rf "$site"; mkdir -p "$site/bin" "$work/C:/share" "$work/C:/Program Files/Northwind Devices/LoRa"
cp -r "$src/Global.asax" "$src/Web.config" "$src/Views" "$site/"
cp "$src"/bin/Debug/*.dll "$site/bin/"
lora='C:\Program Files\Northwind Devices\LoRa\'
for f in /tmp/lora-suite/LoRaDataCollectorService/LoRaDataCollectorLog.txt "$SUITE_ROOT/008_LoRaINDDeviceImporter/src/bin/Debug/net48/LoRa_IND_DeviceImporter.exe.config"; do
  ln -sf "$f" "$work/C:/Program Files/Northwind Devices/LoRa/"; ln -sf "$f" "$work/$lora$(basename "$f")"
done
GATEWAY_PORT=443 GATEWAY_STATE=/tmp/lora-suite/gateway443 "$SUITE_ROOT/stubs/gateway/rest/start.sh"
exec "$SUITE_ROOT/scripts/serve-web.sh" PelvaRen "$site" 8081
