#!/bin/sh
# Stand-in for the Windows batch files WGRSMSService (002) runs from C:\Program Files\Contoso Devices
# (Restart3GWatcher.bat, RestartServer.bat, RestartTALVITRAServices.bat): restarting the 3G modem
# watcher, the server or the services can't be done on this machine, so it only logs that it ran
# (to ran.log in its folder). scripts/start-WGRSMSService.sh lays it there under each name.
echo "$(date '+%Y-%m-%d %H:%M:%S') $(basename "$0") ran (stand-in: nothing restarted)" >> ran.log
