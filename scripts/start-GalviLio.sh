#!/usr/bin/env bash
# GalviLio (003): lays C:\share\RenameServer (templates and stand-in scripts from 003_GalviLio/share) in the working
# folder /tmp/lora-suite/GalviLio, starts the SQL Server stand-in and runs the form (under Xvfb when headless).
# Runs without MONO_IOMAP: with it, Mono 6.8 maps C:\ paths for File.Copy/CreateText/StreamReader but not for
# File.Exists/Delete/Move, so the templates were never put back. Without it each C:\share\RenameServer\X is one
# file of that name in the working folder. Process.Start runs C:\share\X as /share/X: /share/RenameServer holds
# launchers that run the form's filled scripts in its working folder with sh (a rewritten script loses its execute
# bit). "./start.sh GalviLio lay" only lays the folder (GALVILIO_DIR) and starts the stand-in (tests).
# Files already there are kept: a computer name change leaves RenameServer_Copy.SQL for the customization after it.
set -e
unset MONO_IOMAP
src="$SUITE_ROOT/003_GalviLio/src"; bin="$src/bin/Debug/net48"; work=${GALVILIO_DIR:-/tmp/lora-suite/GalviLio}
[ -f "$bin/GalviLio.exe" ] || dotnet build "$src/GalviLio.vbproj" -v q -nologo >/dev/null
mkdir -p "$work" /share/RenameServer
for f in "$SUITE_ROOT/003_GalviLio/share/RenameServer/"*; do
  f=$(basename "$f"); cp -n "$SUITE_ROOT/003_GalviLio/share/RenameServer/$f" "$work/C:\\share\\RenameServer\\$f"
  case $f in *.[cC]md) printf '#!/bin/sh\nexec sh "$PWD/C:\\\\share\\\\RenameServer\\\\$(basename "$0")"\n' > "/share/RenameServer/$f"
    chmod +x "/share/RenameServer/$f" ;; esac
done
"$SUITE_ROOT/stubs/sqlserver/start.sh" || echo "SQL Server stand-in did not start: the SQL jobs will fail" >&2
[ "$1" = lay ] && exit 0
cp "$bin"/GalviLio.exe* "$work/"
cd "$work"
if [ -z "$DISPLAY" ]; then exec xvfb-run -a mono GalviLio.exe; fi
exec mono GalviLio.exe
