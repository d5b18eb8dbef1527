#!/usr/bin/env bash
# DirectoryMonitorService (001): runs the service with mono-service in the background, in the working folder
# /tmp/lora-suite/DirectoryMonitorService (or $1), where it watches incoming/ for image fragments.
# Logs: <working folder>/logs/. Stop: kill $(cat <working folder>/DirectoryMonitorService.lock)
set -e
bin="$SUITE_ROOT/001_DirectoryMonitorService/src/bin/Debug/net48"
[ -f "$bin/DirectoryMonitorService.exe" ] || dotnet build "$SUITE_ROOT/001_DirectoryMonitorService/src/DirectoryMonitorService.csproj" >/dev/null
work="${1:-/tmp/lora-suite/DirectoryMonitorService}"
# The folders the config names (appSettings *Directory), and the digit templates the classifier reads.
mkdir -p "$work"/{incoming,assembled,processed,imageArchive,digits,logs}
cp -r "$bin/model" "$work/"
[ -x "$SUITE_ROOT/stubs/sqlserver/start.sh" ] && "$SUITE_ROOT/stubs/sqlserver/start.sh"
mono-service -d:"$work" -l:"$work/DirectoryMonitorService.lock" "$bin/DirectoryMonitorService.exe"
echo "DirectoryMonitorService started in $work (drop fragments into $work/incoming/)"
