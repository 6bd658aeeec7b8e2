#!/usr/bin/env bash
# Builds everything and starts the SQL Server stand-in (stubs/) on 127.0.0.1:14330 with the schema and
# the sample rows; then "bash run.sh test" runs the tests and "bash run.sh example N" lists company N's cheques.
set -e
cd "$(dirname "$0")"
for p in stubs/SqlServerStandIn tests example; do dotnet build -nologo -v q $p; done
dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll 14330 src/schema.sql example/sample.sql &
trap "kill $!" EXIT
until (: </dev/tcp/127.0.0.1/14330) 2>/dev/null; do sleep 0.2; done
if [ "$1" = test ]; then
  mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/Tests.dll
else
  mono example/bin/Debug/net48/Example.exe "$2"
fi
