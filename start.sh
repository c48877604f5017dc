#!/usr/bin/env bash
# Builds LORBEVIO and starts it as a user runs it: the SQL Server stand-in (port 1433, database
# edoka.db made from edoka.sql), the MQ queue manager stand-in (port 1414, queue folders under
# queues/), then the service under mono-service. Ctrl+C (or SIGTERM) stops the service, which
# calls OnStop, and then the stand-ins.
set -e
cd "$(dirname "$0")"
dotnet build src/LORBEVIO.vbproj -nologo -v q
cd src/bin/Debug/net48
mkdir -p watch debug queues/LORBEVIO.IN
export LANG=de_CH.UTF-8 MONO_IOMAP=all
mono SqlServer.exe 1433 edoka.db edoka.sql & sql=$!
mono IBM.WMQ.exe 1414 queues & mq=$!
sleep 1
mono-service --no-daemon -l:lorbevio.lock -d:"$PWD" LORBEVIO.exe & svc=$!
stop() { kill -TERM $svc 2>/dev/null; wait $svc; kill $sql $mq 2>/dev/null; exit 0; }
trap stop INT TERM
wait $svc
