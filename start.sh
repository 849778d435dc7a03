#!/usr/bin/env bash
# Builds the service and starts it: the ERP stand-in (stubs/DPServer) on Web.config's DPPortNumber,
# fastcgi-mono-server4 for src/ on 127.0.0.1:9000 and nginx on http://127.0.0.1:8080/DPAPIService.asmx.
# Ctrl-C (or ending this script) stops all three. Logs go to run/.
set -euo pipefail
cd "$(dirname "$0")"
need=""
command -v mono >/dev/null || need="$need mono-complete"
command -v fastcgi-mono-server4 >/dev/null || need="$need mono-fastcgi-server4"
command -v nginx >/dev/null || need="$need nginx-light"
if [ -n "$need" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $need
fi
dotnet build src/AlnoVioDPAPIObjects.vbproj
dotnet build stubs/DPServer/DPServer.vbproj
port=$(sed -n 's/.*key="DPPortNumber" value="-\{0,1\}\([0-9]*\)".*/\1/p' src/Web.config)
mkdir -p run/tmp
pids=()
trap 'exit' INT TERM
trap 'kill "${pids[@]}" 2>/dev/null; nginx -p "$PWD/" -c nginx.conf -s stop 2>/dev/null || true' EXIT
mono stubs/DPServer/bin/Debug/net48/DPServer.exe "$port" > run/dpserver.log 2>&1 &
pids+=($!)
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 &
pids+=($!)
nginx -p "$PWD/" -c nginx.conf
echo "Serving http://127.0.0.1:8080/DPAPIService.asmx (Ctrl-C stops)"
wait -n
