#!/usr/bin/env bash
# The README's start: builds the example host and the stand-in server, runs the setup, starts the
# server, runs the example (browser 1 Chrome, 2 Edge) and stops the server after.
set -euo pipefail
cd "$(dirname "$0")/.."
browser=${1:-1}
port=${PORT:-18080}
dotnet build example/Host.vbproj -nologo -v q
dotnet build stubs/Server/StubServer.vbproj -nologo -v q
run=example/bin/Debug/net48
bash stubs/setup.sh "$run" "$port"
mono stubs/Server/bin/Debug/net48/StubServer.exe --port "$port" &
server=$!
trap 'kill "$server"' EXIT
until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
cd "$run"
MONO_IOMAP=all https_proxy="http://127.0.0.1:$port" no_proxy=localhost,127.0.0.1 \
  mono Host.exe "$browser" "http://127.0.0.1:$port/GWSServices.ashx?"
