#!/usr/bin/env bash
# bash run.sh [test | service | example]
# Installs Mono where it is missing, builds everything and starts the SQL Server stand-in (stubs/SqlServer),
# then runs the tests (the default), the service NorledexApi.exe or the SbsLogger example against it.
# The stand-in stops with the script.
set -euo pipefail
cd "$(dirname "$0")"
command -v mono >/dev/null || { apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-devel; }
dotnet build tordeTec.slnx
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll & standin=$!
trap 'kill $standin 2>/dev/null || true' EXIT
for i in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
export MONO_EVENTLOG_TYPE=local:$PWD/.eventlog
case "${1:-test}" in
    test) dotnet test tordeTec.slnx --no-build -m:1 ;;
    service) mono 001_tordeTec/src/bin/Debug/net48/NorledexApi.exe ;;
    example) mono 002_tordeTec/example/bin/Debug/net48/Example.exe "$(sed -n 's/.*name="Norledex" connectionString="\([^"]*\)".*/\1/p' 001_tordeTec/src/App.config)" ;;
esac
