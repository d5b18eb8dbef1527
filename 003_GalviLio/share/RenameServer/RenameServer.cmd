#!/bin/sh
# Stand-in for RenameServer.cmd (GalviLio, server customization): runs the filled RenameServer.SQL beside it
# against the SQL Server stand-in on 127.0.0.1:1433 with FreeTDS's fisql, as sqlcmd does on Windows, into RenameServer.log.
TDSPORT=1433 fisql -S 127.0.0.1 -U sa -P sa -D TALVITRAData -i "${0%.cmd}.SQL" > "${0%.cmd}.log" 2>&1
