#!/usr/bin/env bash
# UpdateConfig (014): migrates DirectoryMonitorService.exe.config in the folder given (default: the current one).
set -e
exe="$SUITE_ROOT/014_UpdateConfig/src/bin/Debug/net48/UpdateConfig.exe"
[ -f "$exe" ] || dotnet build "$SUITE_ROOT/014_UpdateConfig/src/UpdateConfig.csproj" >/dev/null
cd "${1:-.}"
mono "$exe"
