#!/usr/bin/env bash
# Builds the database stand-in and the example, starts the stand-in on a free loopback port, runs the
# example against it under Mono, and stops the stand-in. Run from anywhere: bash example/run.sh
set -e
cd "$(dirname "$0")/.."
dotnet build stubs/RemoteConnection -o stubs/bin/RemoteConnection -v q -nologo -clp:'ErrorsOnly;NoSummary'
dotnet build example -o example/bin/out -v q -nologo -clp:'ErrorsOnly;NoSummary'
port=$(python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
mono stubs/bin/RemoteConnection/RemoteConnection.exe "$port" > /dev/null &
standin=$!
trap 'kill $standin' EXIT
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
mono example/bin/out/Example.exe "http://127.0.0.1:$port/RemoteConnection.asmx"
