#!/usr/bin/env bash
# Builds the updater and starts it under Mono on $DISPLAY, through the copy of mono named
# DWM01Updater that the build places beside the .exe, so that a second start sees the first.
set -e
cd "$(dirname "$0")"
dotnet build src/DWM01Updater.vbproj -nologo -v q
cd src/bin/Debug/net48
exec ./DWM01Updater DWM01Updater.exe
