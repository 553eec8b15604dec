#!/usr/bin/env bash
# Builds, then starts on 127.0.0.1 the SQL Server stand-in (port 14330), the payment gateway
# stand-in (port 5081) and the GroundPay service (http://127.0.0.1:8085/GroundPay.svc).
# Ctrl-C stops all three. Logs go to run/.
set -e
cd "$(dirname "$0")"
for p in stubs/SqlServer/SqlServer.vbproj stubs/Gateway/Gateway.vbproj host/GroundPayHost.vbproj; do
  dotnet build "$p" -nologo -v q -clp:ErrorsOnly
done
mkdir -p run
trap 'kill $(jobs -p) 2>/dev/null' EXIT
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll > run/sqlserver.log 2>&1 &
dotnet stubs/Gateway/bin/Debug/net10.0/Gateway.dll > run/gateway.log 2>&1 &
for port in 14330 5081; do
  for i in $(seq 1 60); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.5; done
done
mono host/bin/Debug/net48/GroundPayHost.exe &
wait $!
