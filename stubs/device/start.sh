#!/usr/bin/env bash
# Starts the stand-in for the unit (Unit.vb) on a tty: builds it, then socat gives it a
# pseudo-terminal linked at TTY, which it records in the registry where the updater looks.
# Usage: stubs/device/start.sh [TTY [FACTORY.hex [--boot-loader]]]
set -e
here=$(cd "$(dirname "$0")" && pwd)
tty=${1:-/dev/ttyUSB0}
hex=${2:-$here/factory.hex}
dotnet build "$here/Unit.vbproj" -nologo -v q >&2
exec socat pty,raw,echo=0,link="$tty",ignoreeof EXEC:"mono $here/bin/Debug/net48/Unit.exe $tty $hex ${3:-}"
