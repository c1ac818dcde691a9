#!/usr/bin/env bash
# Starts WSMonitor at http://127.0.0.1:40080/ (Service1.asmx, WebServiceVELVILIN.asmx, Acionar.asmx)
# behind nginx and fastcgi-mono-server4, with the stand-ins of stubs/: SQL Server on 127.0.0.1:40003
# and the SuperLogica billing API on 127.0.0.1:40004. Build first: dotnet build WSMonitor.sln
#   bash start.sh [data folder]   the stand-ins' data, default run/data: sql/ holds the databases,
#                                 superlogica/ the JSON that the billing stand-in answers with
#   bash start.sh stop            stops what the last start left running
top=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$top/run"
if [ -f "$top/run/pids" ]; then
  kill $(cat "$top/run/pids") 2>/dev/null
  rm -f "$top/run/pids"
fi
[ -f "$top/run/nginx.pid" ] && nginx -p "$top/" -c nginx.conf -e run/nginx-error.log -s stop 2>/dev/null
sleep 1
[ "${1:-}" = stop ] && exit 0

set -e
data=${1:-$top/run/data}
mkdir -p "$data/sql" "$data/superlogica"
data=$(cd "$data" && pwd)
cd "$top/run"
mono "$top/stubs/SqlServer/bin/SqlServerStandIn.exe" 40003 "$data/sql" "$top/src/App_Data" > "$top/run/sqlserver.log" 2>&1 &
echo $! >> "$top/run/pids"
mono "$top/stubs/SuperLogica/bin/SuperLogicaStandIn.exe" 40004 "$data/superlogica" > "$top/run/superlogica.log" 2>&1 &
echo $! >> "$top/run/pids"
fastcgi-mono-server4 /applications=/:"$top/src/" /socket=tcp:127.0.0.1:40009 > "$top/run/fastcgi.log" 2>&1 &
echo $! >> "$top/run/pids"
nginx -p "$top/" -c nginx.conf -e run/nginx-error.log
for port in 40003 40004 40009 40080; do
  for i in $(seq 100); do
    (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break
    sleep 0.2
  done
done
echo "WSMonitor is at http://127.0.0.1:40080/ (data in $data)"
