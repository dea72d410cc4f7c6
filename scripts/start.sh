#!/usr/bin/env bash
# Starts SyncDM the way its users run it, pointed at the servers and stand-ins on this machine:
# under X (Xvfb where there is no screen), with a settings file made from scripts/SyncDM.xml
# when there is none yet.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
cd "$root"
bash scripts/setup.sh
export MONO_IOMAP=all
conf=${XDG_CONFIG_HOME:-$HOME/.config}/SyncDM
mkdir -p "$conf"
[ -f "$conf/SyncDM.xml" ] || sed "s#@ROOT@#$root#g" scripts/SyncDM.xml > "$conf/SyncDM.xml"
if [ -z "${DISPLAY:-}" ]; then
  pgrep -x Xvfb >/dev/null || (Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &)
  export DISPLAY=:99
fi
cd src/bin/Debug/net48
cp -n "$root"/stubs/LoaderDM/bin/Debug/net48/LoaderDM.exe . 2>/dev/null || true
exec mono SyncDM.exe
