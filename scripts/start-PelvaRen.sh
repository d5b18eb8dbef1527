#!/usr/bin/env bash
# PelvaRen (012): builds its site folder (Global.asax, Web.config, Views, bin/) and serves it on 127.0.0.1:8081.
# The gateway health check reads the collector's log and the importer's config from their Windows paths, which
# land under the working folder /tmp/lora-suite/PelvaRen (MONO_IOMAP); they are linked there when present.
# ./start.sh PelvaRen [stop]
set -e
src="$SUITE_ROOT/012_PelvaRen/src"; work=/tmp/lora-suite/PelvaRen; site=$work/site
[ "$1" = stop ] && exec "$SUITE_ROOT/scripts/serve-web.sh" PelvaRen "$site" 8081 stop
"$SUITE_ROOT/stubs/sqlserver/start.sh"
dotnet build "$src/PelvaRen.csproj" -v q -nologo > /dev/null
rm -rf "$site"; mkdir -p "$site/bin" "$work/C:/share" "$work/C:/Program Files/Northwind Devices/LoRa"
cp -r "$src/Global.asax" "$src/Web.config" "$src/Views" "$site/"
cp "$src"/bin/Debug/*.dll "$site/bin/"
for f in /tmp/lora-suite/LoRaDataCollectorService/LoRaDataCollectorLog.txt /tmp/lora-suite/LoRa_IND_DeviceImporter/LoRa_IND_DeviceImporter.exe.config; do
  [ -e "$f" ] && ln -sf "$f" "$work/C:/Program Files/Northwind Devices/LoRa/"
done
exec "$SUITE_ROOT/scripts/serve-web.sh" PelvaRen "$site" 8081
