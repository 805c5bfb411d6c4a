#!/usr/bin/env bash
# README's start commands: bash start.sh sollano | zendafen | stop-zendafen
# Each starts the SQL Server stand-in first when nothing answers on its port. What they keep (the
# stand-in's database, logs, ZendaFen's lock file, the mails and the event log) goes to run/.
set -eu
cd "$(dirname "$0")"
run=$PWD/run
mkdir -p "$run"

standin() {
  if ! (exec 3<>/dev/tcp/localhost/1433) 2>/dev/null; then
    dotnet build -v q stubs/SqlStandIn
    nohup dotnet stubs/SqlStandIn/bin/Debug/net10.0/SqlStandIn.dll --db "$run/pelleto.db" \
      002_SollaNo/src/SollaNo.sql 003_ZendaFen/src/ZendaFen.sql > "$run/standin.log" 2>&1 &
    until grep -q Listening "$run/standin.log"; do sleep 0.2; done
  fi
}

case "${1:-}" in
  sollano)
    standin
    dotnet build -v q 002_SollaNo/src
    cd 002_SollaNo/src/bin/Debug/net48
    exec mono SollaNo.exe ;;
  *)
    echo "usage: bash start.sh sollano | zendafen | stop-zendafen" >&2
    exit 2 ;;
esac
