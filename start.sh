#!/usr/bin/env bash
# Starts xlMessenger as its user does: builds the add-in, the Excel stand-in (stubs/ExcelHost) and
# the stand-in API server (stubs/NotifyServer), starts the server on 127.0.0.1:${PORT:-8080} and
# opens the host with the add-in. Usage: ./start.sh [book.csv]   (headless: xvfb-run -a ./start.sh)
set -e
cd "$(dirname "$0")"
port=${PORT:-8080}
# The add-in reaches the API at api.<domain>: the domain localhost then means this machine.
grep -q "[[:space:]]api\.localhost\b" /etc/hosts || echo "127.0.0.1 api.localhost" >> /etc/hosts
for p in FenvirelxlMessenger/src stubs/ExcelHost stubs/NotifyServer; do dotnet build "$p" -nologo -v q; done
export MONO_IOMAP=all
mono stubs/NotifyServer/bin/Debug/net48/NotifyServer.exe "$port" &
server=$!
trap 'kill $server' EXIT
mono stubs/ExcelHost/bin/Debug/net48/ExcelHost.exe "$@" --addin FenvirelxlMessenger/src/bin/Debug/net48/Fenvirel.xlMessenger.dll
