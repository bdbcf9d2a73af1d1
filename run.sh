#!/usr/bin/env bash
# ./run.sh test   builds every part and runs all tests against the servers they need.
# ./run.sh start  builds and runs the DSUpload service in the foreground, with what it talks to.
# Each mode keeps its files in run/<mode>; stopping the script (Ctrl-C) stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
mode=${1:?usage: ./run.sh test|start}
export MONO_IOMAP=all RUN_DIR="$PWD/run/$mode"
if [ "$mode" = test ]; then rm -rf "$RUN_DIR"; fi   # each test run starts from empty servers
mkdir -p "$RUN_DIR/ftp"
dotnet build DSUpload.slnx

pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
trap 'exit 130' INT TERM
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u dsupload -P dsupload -d "$RUN_DIR/ftp" -w \
    > "$RUN_DIR/ftp.log" 2>&1 & pids+=($!)
/usr/bin/python3 -u -W ignore -m smtpd -n -c DebuggingServer localhost:25 > "$RUN_DIR/smtp.log" 2>&1 & pids+=($!)
/usr/bin/python3 -u stubs/PlanNetDocManagement.py 8731 > "$RUN_DIR/webservice.log" 2>&1 & pids+=($!)
ports="2121 25 8731"
if [ "$mode" = test ]; then
    /usr/bin/python3 -u stubs/tds_server.py 14330 005_LorneZa/tests/procedures "$RUN_DIR/sqlserver.db" \
        > "$RUN_DIR/sqlserver.log" 2>&1 & pids+=($!)
    ports="$ports 14330"
fi
for port in $ports; do
    until (: > /dev/tcp/127.0.0.1/$port) 2>/dev/null; do sleep 0.2; done
done

case $mode in
    test) dotnet test DSUpload.slnx --no-build ;;
    start)
        # The service runs from a copy of its build in run/start, its working folder, where its
        # relative settings (./publish, ./staging, ./staging.db, ./logs, ./MailMessages) point.
        cd "$RUN_DIR"
        cp -r ../../002_DSUploadService/src/bin/Debug/net48/. .
        mkdir -p publish staging logs eventlog
        [ -f staging.db ] || sqlite3 staging.db < ../../002_DSUploadService/src/Staging.sql
        MONO_EVENTLOG_TYPE="local:$RUN_DIR/eventlog" mono-service --no-daemon -l:service.lock -d:. \
            DSUploadService.exe & pids+=($!)
        wait $! ;;
esac
