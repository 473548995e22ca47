#!/usr/bin/env bash
# Starts the SQL Server stand-in (stubs/SqlServer, for tests and the example) on 127.0.0.1:1433
# (or the port given) with a fresh database made from db/*.sql, unless something already
# listens there; prints its pid. Build first: dotnet build Enterprise.sln.
set -eu
cd "$(dirname "$0")/.."
port=${1:-1433}
answers() { (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; }
if answers; then
  echo "127.0.0.1:$port already answers" >&2
  exit 0
fi
log=/tmp/erp-sqlserver-$port.log
nohup mono stubs/SqlServer/bin/Debug/SqlServer.exe "$port" "/tmp/erp-sqlserver-$port.db" db/*.sql >"$log" 2>&1 &
pid=$!
for _ in $(seq 100); do
  if answers; then
    echo "$pid"
    exit 0
  fi
  if ! kill -0 "$pid" 2>/dev/null; then
    echo "SQL Server stand-in stopped; $log says:" >&2
    cat "$log" >&2
    exit 1
  fi
  sleep 0.2
done
echo "SQL Server stand-in does not answer on 127.0.0.1:$port after 20 s; see $log" >&2
kill "$pid"
exit 1
