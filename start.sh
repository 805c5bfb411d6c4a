#!/usr/bin/env bash
# README's start commands: bash start.sh sollano | zendafen | stop-zendafen | install-zendafen
# Each program starts the SQL Server stand-in first when nothing answers on its port, and ZendaFen the
# SMTP server too. What they keep (the stand-in's database, logs, ZendaFen's lock file, the mails and
# the event log) goes to run/.
set -eu
cd "$(dirname "$0")"
root=$PWD
run=$root/run
mkdir -p "$run"

standin() {
  if ! (exec 3<>/dev/tcp/localhost/1433) 2>/dev/null; then
    dotnet build -v q stubs/SqlStandIn
    nohup dotnet stubs/SqlStandIn/bin/Debug/net10.0/SqlStandIn.dll --db "$run/pelleto.db" \
      SollaNo/src/SollaNo.sql ZendaFen/src/ZendaFen.sql > "$run/standin.log" 2>&1 &
    until grep -q Listening "$run/standin.log"; do sleep 0.2; done
  fi
}

case "${1:-}" in
  sollano)
    standin
    dotnet build -v q SollaNo/src
    cd SollaNo/src/bin/Debug/net48
    exec mono SollaNo.exe ;;
  zendafen)
    standin
    if ! (exec 3<>/dev/tcp/localhost/25) 2>/dev/null; then
      mkdir -p "$run/mail/cur" "$run/mail/new" "$run/mail/tmp"
      nohup /usr/bin/python3 -m aiosmtpd -n -l localhost:25 -c aiosmtpd.handlers.Mailbox "$run/mail" > "$run/smtp.log" 2>&1 &
      until (exec 3<>/dev/tcp/localhost/25) 2>/dev/null; do sleep 0.2; done
    fi
    dotnet build -v q ZendaFen/src
    cd ZendaFen/src/bin/Debug/net48
    MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$run/eventlog" ODBCINI="$root/ZendaFen/src/odbc.ini" \
      mono-service -l:"$run/zendafen.lock" ZendaFen.exe ;;
  stop-zendafen)
    kill "$(cat "$run/zendafen.lock")" ;;
  install-zendafen)
    dotnet build -v q ZendaFen/src
    cd ZendaFen/src/bin/Debug/net48
    mono /usr/lib/mono/4.5/installutil.exe ZendaFen.exe ;;
  *)
    echo "usage: bash start.sh sollano | zendafen | stop-zendafen | install-zendafen" >&2
    exit 2 ;;
esac
