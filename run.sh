#!/usr/bin/env bash
# ./run.sh test   builds every part and runs all tests against the servers they need.
# Each mode keeps its servers' files in run/<mode>; stopping the script stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
mode=${1:?usage: ./run.sh test}
export MONO_IOMAP=all RUN_DIR="$PWD/run/$mode"
mkdir -p "$RUN_DIR/ftp"
dotnet build DSUpload.slnx

pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u dsupload -P dsupload -d "$RUN_DIR/ftp" -w \
    > "$RUN_DIR/ftp.log" 2>&1 & pids+=($!)
/usr/bin/python3 -u -W ignore -m smtpd -n -c DebuggingServer localhost:25 > "$RUN_DIR/smtp.log" 2>&1 & pids+=($!)
for port in 2121 25; do
    until (: > /dev/tcp/127.0.0.1/$port) 2>/dev/null; do sleep 0.2; done
done

case $mode in
    test) dotnet test DSUpload.slnx --no-build ;;
esac
