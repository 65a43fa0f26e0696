#!/usr/bin/env bash
# Builds the program and the stand-ins, and runs the tests on an Xvfb display with icewm (its
# window manager and tray).
set -e
top=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$top/src" -v q -nologo
dotnet build "$top/stubs" -v q -nologo
export DISPLAY=:97
Xvfb :97 -screen 0 1024x768x24 & xvfb=$!
sleep 1
icewm & icewm=$!
trap 'kill $icewm $xvfb' EXIT
sleep 2
dotnet test "$top/tests" -nologo "$@"
