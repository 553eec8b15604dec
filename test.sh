#!/usr/bin/env bash
# Builds everything, starts the stand-ins and the service (start.sh), runs all the tests under
# Mono with the NUnit console runner, and stops what it started.
set -e
cd "$(dirname "$0")"
dotnet build tests/ElroliaEncryption.Tests.vbproj -nologo -v q -clp:ErrorsOnly
mkdir -p run
bash start.sh > run/start.log 2>&1 &
START=$!
trap 'kill $START 2>/dev/null; wait $START 2>/dev/null || true' EXIT
for i in $(seq 1 240); do grep -q "GroundPay service at" run/start.log && break; sleep 0.5; done
grep "GroundPay service at" run/start.log || { cat run/start.log; exit 1; }
RUNNER=$(find "$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')" -path "*nunit.consolerunner/3.16.3/tools/nunit3-console.exe" | head -1)
mono "$RUNNER" tests/bin/Debug/net48/ElroliaEncryption.Tests.dll --noresult --labels=Before
