#!/usr/bin/env bash
# Starts SetPdv on this machine: builds it, starts the SQL Server stand-in on 127.0.0.1:1433
# (its data, with BdPdv, in run/data), makes a sample backup of today under the backup root
# run/bak/ when missing, and runs the program under Mono in the working folder run/.
set -u
cd "$(dirname "$0")"
dotnet build stubs/SqlServer -nologo -v q >/dev/null || exit 1
dotnet build src -nologo -v q >/dev/null || exit 1
run=$PWD/run
mkdir -p "$run/data" "$run/bak"
export SETPDV_BAKPATH="$run/bak/" MONO_IOMAP=all
day=$(date +%Y%m%d)
[ -f "$run/bak/${day:0:4}/BK$day.zip" ] || stubs/make-backup.sh "$day" "$run/bak"
if ! (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  dotnet stubs/SqlServer/bin/SqlServer.dll "$run/data" 1433 > "$run/server.log" 2>&1 &
  server=$!
  for _ in $(seq 100); do (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
[ -f "$run/SetPdv.dat" ] || echo 'localhost\SQLEXPRESS,1433' > "$run/SetPdv.dat"
# Mono cannot start a process in a folder written with "\" (the archiver's working folders
# run\ and run\tmpBD), so links of those names point at the real folders.
ln -sfn run 'run\'; ln -sfn run/tmpBD 'run\tmpBD'
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &
  xvfb=$!
  export DISPLAY=:99
  echo "SetPdv runs on the virtual display :99"
fi
(cd "$run" && mono ../src/bin/Debug/net48/SetPdv.exe)
kill ${server:-} ${xvfb:-} 2>/dev/null
exit 0
