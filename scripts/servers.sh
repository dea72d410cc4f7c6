#!/usr/bin/env bash
# Starts the servers SyncDM talks to, all on this machine: MariaDB (the web MySQL database, and the
# store behind the SQL Server stand-in), the SQL Server stand-in on port 1433, the update server's
# FTP stand-in on port 21 and the web check's HTTP server on port 80. Loads both schemas: without
# arguments into the databases a user's run works on, once; with WEB LOCAL COPYMASTER (the tests'
# own databases) into those, made anew.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
cd "$root"
export MONO_IOMAP=all
logs=/tmp/syncdm-servers; mkdir -p $logs

web=${1:-dm_web} local=${2:-DeliveryMaster} cm=${3:-CopyMaster}

mariadb -e 'SELECT 1' >/dev/null 2>&1 || service mariadb start >/dev/null
[ $# = 0 ] || mariadb -e "DROP DATABASE IF EXISTS \`$web\`; DROP DATABASE IF EXISTS \`$local\`; DROP DATABASE IF EXISTS \`$cm\`"
mariadb <<SQL
CREATE DATABASE IF NOT EXISTS \`$web\`;
CREATE DATABASE IF NOT EXISTS \`$local\`;
CREATE DATABASE IF NOT EXISTS \`$cm\`;
CREATE USER IF NOT EXISTS 'dm_web'@'localhost' IDENTIFIED BY 'dm_web_pass';
CREATE USER IF NOT EXISTS 'dm_user'@'localhost' IDENTIFIED BY 'dm_pass';
GRANT ALL ON *.* TO 'dm_web'@'localhost';
GRANT ALL ON *.* TO 'dm_user'@'localhost';
SQL
mariadb "$web" < src/Schema/WebDatabase.sql

standin=stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  nohup mono $standin --listen 127.0.0.1:1433 --mariadb 127.0.0.1:3306 >$logs/sqlserver.log 2>&1 &
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
# The local schema (DROP and CREATE) is loaded once, when the local database has no tables yet.
if [ "$(mariadb -N -e "SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = '$local'")" = 0 ]; then
  sed -e "s/^USE DeliveryMaster/USE $local/" -e "s/^USE CopyMaster/USE $cm/" src/Schema/LocalDatabases.sql > $logs/$local.sql
  mono $standin --exec $logs/$local.sql --user dm_user --password dm_pass --database "$local"
fi

(exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null || bash stubs/UpdateServer/start.sh /tmp/syncdm-ftp >$logs/ftp.log
if ! (exec 3<>/dev/tcp/127.0.0.1/80) 2>/dev/null; then
  nohup /usr/bin/python3 -m http.server 80 --bind 127.0.0.1 --directory stubs/WebCheck >$logs/http.log 2>&1 &
fi
