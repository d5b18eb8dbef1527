#!/usr/bin/env bash
# LoRa_IND_DeviceImporter (008): starts the gateway REST stand-in (https://127.0.0.1:8443, trusted for Mono),
# copies the built program to /tmp/lora-suite/LoRa_IND_DeviceImporter and runs it (under Xvfb when headless).
# In the form type 127.0.0.1:8443 as the gateway's address.
set -e
src="$SUITE_ROOT/008_LoRaINDDeviceImporter/src"; bin="$src/bin/Debug/net48"; work=/tmp/lora-suite/LoRa_IND_DeviceImporter
[ -f "$bin/LoRa_IND_DeviceImporter.exe" ] || dotnet build "$src/LoRa_IND_DeviceImporter.csproj" -v q -nologo >/dev/null
"$SUITE_ROOT/stubs/gateway/rest/start.sh"
mkdir -p "$work" && cp "$bin"/*.exe "$bin"/*.dll "$bin"/*.exe.config "$work/"
cd "$work"
if [ -z "$DISPLAY" ]; then exec xvfb-run -a mono LoRa_IND_DeviceImporter.exe; fi
exec mono LoRa_IND_DeviceImporter.exe
