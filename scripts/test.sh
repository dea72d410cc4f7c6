#!/usr/bin/env bash
# On a clean checkout: installs what is missing, starts the servers, builds, and runs every test.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
cd "$root"
bash scripts/setup.sh
# The tests' own databases (tests/SyncDM.Tests/TestEnv.vb names them), made anew.
bash scripts/servers.sh dm_web_test DeliveryMasterTest CopyMasterTest
export MONO_IOMAP=all
# The tests keep their settings and logs apart from a user's.
export XDG_CONFIG_HOME=/tmp/syncdm-test-config
rm -rf "$XDG_CONFIG_HOME"; mkdir -p "$XDG_CONFIG_HOME"
if [ -z "${DISPLAY:-}" ]; then
  pgrep -x Xvfb >/dev/null || (Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &)
  export DISPLAY=:99
fi
dotnet build -nologo -v q tests/SyncDM.Tests/SyncDM.Tests.vbproj
set +e
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
  tests/SyncDM.Tests/bin/Debug/net48/SyncDM.Tests.dll -noshadow -parallel none "$@" | tee /tmp/syncdm-tests.log
rc=${PIPESTATUS[0]}
set -e
# The runner's summary as a plain "N passed, N failed" line.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' /tmp/syncdm-tests.log |
  { read -r t e f s; echo "$((t - e - f - s)) passed, $((e + f)) failed, $s skipped"; [ $((e + f)) = 0 ] && [ "$t" -gt 0 ]; }
exit $rc
