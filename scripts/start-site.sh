#!/usr/bin/env bash
# The WebForms site (004, 005, 007, 013): builds the web projects, lays the site folder /tmp/lora-suite/site
# (every part's markup, Web.config, bin/ with the web assemblies and stand-ins), starts the database stand-in
# and serves the folder with fastcgi-mono-server4 behind nginx on http://127.0.0.1:8080/ in the background.
# The site folder is also the working folder: c:\WGRlog and C:\TALVITRALog land under it (MONO_IOMAP).
#   ./start.sh site           build, copy what changed, start what isn't running (idempotent)
#   ./start.sh site nobuild   the same without building (the tests' fixture, after the build)
#   ./start.sh site stop      stop nginx and the FastCGI server
set -e
. "$(dirname "$0")/env.sh"
site=/tmp/lora-suite/site
run=/tmp/lora-suite/site-run
mkdir -p "$run" "$site/bin"
# One run at a time; the lock is not handed to the servers started below (flock -o).
[ -n "$SITE_LOCKED" ] || SITE_LOCKED=1 exec flock -o "$run/start.lock" "$0" "$@"
stop() {
  for p in nginx fastcgi; do
    [ -f "$run/$p.pid" ] && kill "$(cat "$run/$p.pid")" 2>/dev/null || true
    rm -f "$run/$p.pid"
  done
}
if [ "$1" = stop ]; then stop; echo "site stopped"; exit 0; fi

if [ "$1" != nobuild ]; then
  dotnet build "$SUITE_ROOT/013_part/src/App.vbproj" -nologo -v q >"$run/build.log" 2>&1 || { cat "$run/build.log"; exit 1; }
  for part in 004_part 007_part; do
    dotnet build "$SUITE_ROOT/$part/src/App.vbproj" -nologo -v q >>"$run/build.log" 2>&1 || echo "warning: $part does not build; its pages are left out (see $run/build.log)"
  done
fi

# Whatever assemblies exist are copied; markup and Web.config of every part.
for part in 004_part 005_part 007_part 013_part; do
  changed=$changed$(cp -u -v "$SUITE_ROOT/$part"/src/bin/Debug/net48/*.dll "$site/bin/" 2>/dev/null || true)
  for f in "$SUITE_ROOT/$part"/src/*.aspx "$SUITE_ROOT/$part"/src/*.master; do
    [ -f "$f" ] && cp -u "$f" "$site/"
  done
done
cp -u "$SUITE_ROOT/013_part/src/Web.config" "$site/Web.config"
# 007's nodeStatus.aspx and 004's NodeStatus.aspx differ only in letter case, which Mono's case-blind paths
# (MONO_IOMAP) make one page: 007's is served from a folder of its own, /007/nodeStatus.aspx.
if [ -f "$site/nodeStatus.aspx" ]; then mkdir -p "$site/007" && mv -f "$site/nodeStatus.aspx" "$site/007/"; fi
# The code writes both c:\... and C:\...: one folder under both names.
mkdir -p "$site/c:/WGRlog" "$site/c:/TALVITRALog"
if [ -d "$site/C:" ] && [ ! -L "$site/C:" ]; then cp -r "$site/C:/." "$site/c:/" && rm -rf "$site/C:"; fi
[ -e "$site/C:" ] || ln -s "c:" "$site/C:"
[ -e "$site/c:/wgrlog" ] || ln -s WGRlog "$site/c:/wgrlog"

[ -x "$SUITE_ROOT/stubs/sqlserver/start.sh" ] && "$SUITE_ROOT/stubs/sqlserver/start.sh"

# New assemblies: restart the FastCGI server now rather than when ASP.NET notices them mid-request.
if [ -n "$changed" ] && [ -f "$run/fastcgi.pid" ]; then
  kill "$(cat "$run/fastcgi.pid")" 2>/dev/null || true
  for i in $(seq 1 50); do kill -0 "$(cat "$run/fastcgi.pid")" 2>/dev/null || break; sleep 0.2; done
  rm -f "$run/fastcgi.pid"
fi
if ! { [ -f "$run/fastcgi.pid" ] && kill -0 "$(cat "$run/fastcgi.pid")" 2>/dev/null; }; then
  cd "$site"
  setsid fastcgi-mono-server4 --applications=/:"$site" --socket=tcp:127.0.0.1:9080 \
    </dev/null >"$run/fastcgi.log" 2>&1 &
  echo $! >"$run/fastcgi.pid"
fi
if ! { [ -f "$run/nginx.pid" ] && kill -0 "$(cat "$run/nginx.pid")" 2>/dev/null; }; then
  nginx -c "$SUITE_ROOT/scripts/site-nginx.conf" </dev/null >/dev/null 2>&1
fi
for i in $(seq 1 120); do
  code=$(curl -s -o /dev/null -w "%{http_code}" http://127.0.0.1:8080/login.aspx || true)
  [ "$code" = 200 ] && break
  sleep 1
done
echo "site served on http://127.0.0.1:8080/ (HTTP $code; logs in $run)"
