#!/usr/bin/env bash
# Builds the program, starts the game-server stand-in on 127.0.0.1:8080 and runs the program
# under Mono (arguments, e.g. 480x640, go to the program).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build GPSMission.sln
mono stubs/AWEServer/bin/Debug/net48/AWEServer.exe 8080 &
server=$!
trap 'kill $server' EXIT
sleep 1
cd 007_GPSMissionWM5PPC/src/bin/Debug/net48
MONO_IOMAP=all mono GPSMissionWM5PPC.exe "$@"
