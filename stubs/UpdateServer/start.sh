#!/bin/bash
# Update-server stand-in: anonymous read-only FTP (Debian's python3-pyftpdlib) on 127.0.0.1:21.
# Usage: start.sh ROOT  -- serves ROOT; the update files go in the folder it prints.
set -e
root=$(realpath -m "$1")
dir="$root/synchrocm_ftp2/updates.example/htdocs/software/SyncDM"
mkdir -p "$dir"
if (exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null; then echo "something already answers on 127.0.0.1:21" >&2; exit 1; fi
nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 21 -d "$root" >"$root.log" 2>&1 &
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null && break; sleep 0.2; done
(exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null || { echo "FTP stand-in did not start, see $root.log" >&2; exit 1; }
echo "FTP stand-in pid $! serving $dir"
