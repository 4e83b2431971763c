#!/usr/bin/env bash
# Builds the web service and starts it: fastcgi-mono-server4 on the web root behind nginx on
# 127.0.0.1:8080. They keep running; `bash start.sh stop` stops them.
set -euo pipefail
cd "$(dirname "$0")"
run=$PWD/.run
stop() {
  for p in "$run"/*.pid; do [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null; rm -f "$p"; done
  return 0
}
stop
[ "${1:-}" = stop ] && exit 0
mkdir -p "$run"
dotnet build 001_RenleTro/src/RenleTro.csproj -v q -nologo
export MONO_IOMAP=all
nohup fastcgi-mono-server4 /applications=/:"$PWD/001_RenleTro/src/RenleTro" /socket=tcp:127.0.0.1:9000 \
  > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$PWD/001_RenleTro/nginx.conf" -p "$run/"
for _ in $(seq 60); do
  curl -sf -o /dev/null 'http://127.0.0.1:8080/WSDL_Pelleno.asmx?wsdl' && break
  sleep 1
done
echo "Serving http://127.0.0.1:8080/WSDL_Pelleno.asmx; stop with: bash start.sh stop"
