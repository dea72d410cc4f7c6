#!/usr/bin/env bash
# Installs what SyncDM, its tests and its stand-ins need (Debian packages; NuGet packages come
# with the dotnet builds), starts the servers and builds the program and the stand-ins.
# Safe to run again: what is there already is left as it is.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
cd "$root"
export MONO_IOMAP=all

need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v mariadbd >/dev/null || need+=(mariadb-server)
command -v Xvfb >/dev/null || need+=(xvfb)
# The FTP stand-in runs Debian's /usr/bin/python3.
/usr/bin/python3 -c 'import pyftpdlib' 2>/dev/null || need+=(python3-pyftpdlib)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

# The update server, the web check host and the web database server all answer on this machine.
for host in updates.example srv1.sync-updates.example srv2.sync-updates.example srv3.sync-updates.example; do
  grep -q " $host\$" /etc/hosts || echo "127.0.0.1 $host" >> /etc/hosts
done

# Builds: the program, the SQL Server stand-in and the two companion stand-ins.
for p in src/SyncDM.vbproj stubs/SqlServer/SqlServerStandIn.vbproj stubs/LoaderDM/LoaderDM.vbproj stubs/SynchroCM/SynchroCM.vbproj; do
  dotnet build -nologo -v q "$p" >/dev/null || dotnet build -nologo "$p"
done

bash scripts/servers.sh
