#!/usr/bin/env bash
# Starts the telescope stand-in on a pseudo-terminal linked as COM1 and on 127.0.0.1:5403, runs the
# example against both, then stops them. The stand-in's log (stderr) shows the commands it got.
set -e
cd "$(dirname "$0")/../.."
dotnet build -nologo -v q stubs/Telescope > /dev/null
dotnet build -nologo -v q 004_Valvinex/example > /dev/null
scope=stubs/Telescope/bin/Debug/net48/Telescope.exe
socat pty,link=COM1,raw,echo=0 "EXEC:mono $scope serial Autostar 30Ab P" & serial=$!
mono $scope net 5403 LX2001 2.1b & net=$!
trap 'kill $serial $net; rm -f COM1' EXIT
sleep 2
mono 004_Valvinex/example/bin/Debug/net48/ScopeConnect.Example.exe COM1 127.0.0.1
