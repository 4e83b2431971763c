#!/usr/bin/env bash
# Builds and starts the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1,14330, its sa password
# line 4 of Url.txt, with the schema of BDPelleno and of this year's operational database, then
# any T-SQL scripts given as arguments; copies Url.txt to /SierraDocs/WSDL_Pelleno/; starts
# fastcgi-mono-server4 on the web root behind nginx on 127.0.0.1:8080. They keep running;
# `bash start.sh stop` stops them.
set -euo pipefail
cd "$(dirname "$0")"
run=$PWD/.run
stop() {
  for p in "$run"/*.pid; do [ -f "$p" ] && { kill "$(cat "$p")" 2>/dev/null || true; }; rm -f "$p"; done
  return 0
}
stop
[ "${1:-}" = stop ] && exit 0
mkdir -p "$run"
dotnet build RenleTro/RenleTro.csproj -v q -nologo
dotnet build stubs/SqlServer -v q -nologo -o "$run/SqlServer"
licence=$(sed -n 2p RenleTro_Lib/Url.txt | tr -d '\r')
ope=BDOpe_${licence}_$(date +%Y)
printf 'CREATE DATABASE %s\nGO\nUSE %s\nGO\n' "$ope" "$ope" | cat - RenleTro_Lib/sql/BDOpe.sql > "$run/BDOpe.sql"
rm -rf "$run/data"
MSSQL_SA_PASSWORD=$(sed -n 4p RenleTro_Lib/Url.txt | tr -d '\r') nohup dotnet "$run/SqlServer/SqlServer.dll" 14330 "$run/data" RenleTro_Lib/sql/BDPelleno.sql "$run/BDOpe.sql" "$@" \
  > "$run/SqlServer.log" 2>&1 &
echo $! > "$run/SqlServer.pid"
until grep -q 127.0.0.1 "$run/SqlServer.log"; do
  kill -0 "$(cat "$run/SqlServer.pid")" 2>/dev/null || { cat "$run/SqlServer.log"; exit 1; }
  sleep 0.2
done
mkdir -p /SierraDocs/WSDL_Pelleno
cp RenleTro_Lib/Url.txt /SierraDocs/WSDL_Pelleno/Url.txt
export MONO_IOMAP=all
nohup fastcgi-mono-server4 /applications=/:"$PWD/RenleTro" /socket=tcp:127.0.0.1:9000 \
  > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$PWD/nginx.conf" -p "$run/"
for _ in $(seq 60); do
  curl -sf -o /dev/null 'http://127.0.0.1:8080/WSDL_Pelleno.asmx?wsdl' && break
  sleep 1
done
echo "Serving http://127.0.0.1:8080/WSDL_Pelleno.asmx; stop with: bash start.sh stop"
