#!/usr/bin/env bash
# Builds the program and the stand-ins in stubs/, joins COM1 to the AXiS 64 stand-in through a
# pseudo-terminal in run/, and starts the program there on $DISPLAY.
set -e
top=$(cd "$(dirname "$0")" && pwd)
stubs=$top/stubs/bin/Debug/net48
dotnet build "$top/src" -nologo -v q
dotnet build "$top/stubs" -nologo -v q
mkdir -p "$top/run"
cd "$top/run"
trap 'kill $(jobs -p) 2>/dev/null' EXIT
socat pty,link=COM1,raw,echo=0 pty,link=AXIS,raw,echo=0 &
sleep 1
mono "$stubs/Axis64.exe" AXIS &
LD_PRELOAD=$stubs/serialhw.so MONO_IOMAP=all mono "$top/src/bin/Debug/net48/MIDIUpdate10.exe"
