#!/usr/bin/env bash
# WGRSMSService (002): runs the service with mono-service in the background in the working folder
# /tmp/lora-suite/WGRSMSService (or $1), with its stand-ins: the database (stubs/sqlserver), the SMTP sink
# (mail kept in /tmp/lora-suite/mail) and the TALVITRA web service (pending commands in
# /tmp/lora-suite/talvitra-commands.txt). Log: <working folder>/C:/WGRlog/WGRSMSService_Log.txt.
# Stop: kill $(cat <working folder>/WGRSMSService.lock)
set -e
bin="$SUITE_ROOT/002_WGRSMSService/src/bin/Debug/net48"
[ -f "$bin/WGRSMSService.exe" ] || dotnet build "$SUITE_ROOT/002_WGRSMSService/src/WGRSMSService.vbproj" >/dev/null
work="${1:-/tmp/lora-suite/WGRSMSService}"
# C:\WGRlog (log, as the registry seed names it) and C:\Program Files\Contoso Devices (batch files) under the
# working folder; Mono starts a batch file found in the process's own folder, so a link to each sits there too.
dev="$work/C:/Program Files/Contoso Devices"
mkdir -p "$work/C:/WGRlog" "$dev" /tmp/lora-suite/mail
for f in Restart3GWatcher RestartServer RestartTALVITRAServices; do
  install -m 755 "$SUITE_ROOT/stubs/contoso-devices/restart-stand-in.sh" "$dev/$f.bat"
  ln -sfn "C:/Program Files/Contoso Devices/$f.bat" "$work/$f.bat"
done
# A registry copy made before this service's values were in the seed gets the seed again.
grep -q SMSServiceLogFileName "$MONO_REGISTRY_PATH/LocalMachine/software/cypress/values.xml" ||
  cp -r "$SUITE_ROOT/registry/." "$MONO_REGISTRY_PATH/"
[ -x "$SUITE_ROOT/stubs/sqlserver/start.sh" ] && "$SUITE_ROOT/stubs/sqlserver/start.sh"
touch /tmp/lora-suite/talvitra-commands.txt
answers() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
if ! answers 2525; then
  setsid nohup python3 "$SUITE_ROOT/stubs/smtp-sink/smtp_sink.py" /tmp/lora-suite/mail 2525 >/tmp/lora-suite/smtp-sink.log 2>&1 </dev/null &
fi
if ! answers 8090; then
  setsid nohup python3 "$SUITE_ROOT/stubs/talvitra-webservice/talvitra_ws.py" /tmp/lora-suite/talvitra-commands.txt 8090 \
    >/tmp/lora-suite/talvitra-ws.log 2>&1 </dev/null &
fi
mono-service -d:"$work" -l:"$work/WGRSMSService.lock" "$bin/WGRSMSService.exe"
echo "WGRSMSService started in $work (log: $work/C:/WGRlog/WGRSMSService_Log.txt, mail: /tmp/lora-suite/mail)"
