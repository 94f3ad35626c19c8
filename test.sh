#!/usr/bin/env bash
# Builds everything and runs the tests: under Mono, in a virtual display (Xvfb), against the
# SQL Server stand-in (stubs/SqlServer) on a port of its own with a fresh data folder, which is
# also the home folder, so that no last folder kept by Mono's file dialog carries over.
set -u
cd "$(dirname "$0")"
dotnet build stubs/SqlServer -nologo -v q || exit 1
dotnet build tests -nologo -v q || exit 1
port=${SETPDV_TEST_PORT:-14330}
data=$(mktemp -d)
dotnet stubs/SqlServer/bin/SqlServer.dll "$data" "$port" > "$data/server.log" 2>&1 &
server=$!
for _ in $(seq 100); do (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
HOME="$data" MONO_IOMAP=all SETPDV_TEST_SERVER="localhost\\SQLEXPRESS,$port" \
  xvfb-run -a -s "-screen 0 1024x768x24" mono --debug tests/bin/Debug/net48/SetPdv.Tests.exe
rc=$?
kill $server
rm -rf "$data"
exit $rc
