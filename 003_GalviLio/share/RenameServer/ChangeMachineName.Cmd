#!/bin/sh
# Stand-in for ChangeMachineName.Cmd (GalviLio, computer name change). Renaming this machine is a host operation:
# this script only records the name asked for in ChangeMachineName.log beside it and renames nothing.
echo "$(date '+%Y-%m-%d %H:%M:%S') computer name change to 'MACHINE_NAME' requested (stand-in: not renamed)" >> "${0%.Cmd}.log"
