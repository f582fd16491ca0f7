#!/usr/bin/env bash
# Builds everything, starts the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:14330 with a
# fresh database, runs the tests ("bash run.sh test") or the example ("bash run.sh example"),
# and stops the stand-in.
set -eu
cd "$(dirname "$0")"
out="$PWD/build"
for project in stubs/SqlServer/SqlServer.vbproj tests/LordeNix.Tests/LordeNix.Tests.vbproj example/Example.vbproj; do
  dotnet build -nologo -v q "$project" -o "$out/$(basename "$project" .vbproj)"
done
mono "$out/SqlServer/SqlServer.exe" 14330 src/Schema.sql &
server=$!
trap 'kill $server' EXIT
for _ in $(seq 50); do (echo > /dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done
case "${1:-test}" in
  example) mono "$out/Example/Example.exe" ;;
  *) timeout 900 xvfb-run -a mono "$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" "$out/LordeNix.Tests/LordeNix.Tests.dll" ;;
esac
