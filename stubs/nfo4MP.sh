#!/usr/bin/env bash
# Starts nfo4MP against the web stand-in (stubs/web): starts the stand-in on 127.0.0.1 unless it
# runs (it trusts its own CA at start), then runs the built nfo4MP.exe under mono with http_proxy
# pointing at it and the switches given here. Builds nothing: build first (see README).
set -eu
root=$(cd "$(dirname "$0")/.." && pwd)
web="$root/stubs/web/bin/Debug/net48"
port=${NFO4MP_WEB_PORT:-8765}
if ! (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
  nohup mono "$web/Webdienste.exe" "$port" >"$web/Webdienste.log" 2>&1 &
  for _ in $(seq 100); do
    (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break
    sleep 0.3
  done
fi
export http_proxy="http://127.0.0.1:$port"
exec mono "$root/src/bin/Debug/net48/nfo4MP.exe" "$@"
