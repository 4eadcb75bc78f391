#!/usr/bin/env bash
# Builds CLibrary, its stand-ins and its tests, starts the SQL Server stand-in on
# 127.0.0.1:${CLIBRARY_MSSQL_PORT:-14330}, runs the tests under Mono on a virtual display, and stops
# the stand-in again.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build stubs/SqlServer/SqlServer.vbproj
dotnet build tests/CLibrary.Tests.vbproj
port=${CLIBRARY_MSSQL_PORT:-14330}
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$port" &
server=$!
trap 'kill $server' EXIT
until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
export CLIBRARY_MSSQL="127.0.0.1,$port"
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/bin/Debug/net48/CLibrary.Tests.dll -parallel none
