#!/bin/sh
# Starts one program of ExpSuite: ./start.sh 001|003|004|005
# Builds it, puts the MATLAB stand-in beside it, starts the output-server stand-in when it is not running,
# then runs the program under Mono (inside Xvfb when there is no display).
set -e
cd "$(dirname "$0")"
case "$1" in
  001) DIR=001_ExpSuite/src/bin/Debug; EXE=Tonelag.exe ;;
  003|004|005) DIR=$1_ExpSuite/src/bin/Debug; EXE=ExpSuite$1.exe ;;
  *) echo "usage: $0 001|003|004|005" >&2; exit 2 ;;
esac
dotnet build ExpSuite.slnx -v q -nologo >/dev/null
cp stubs/Matlab/bin/Debug/MatlabStub.dll "$DIR/"
export MONO_IOMAP=all
if ! pgrep -f OutputServer.exe >/dev/null; then
  mono stubs/OutputServer/bin/Debug/OutputServer.exe >/tmp/OutputServer.log 2>&1 &
fi
cd "$DIR"
if [ -n "$DISPLAY" ]; then exec mono "$EXE"; else exec xvfb-run -a -s "-screen 0 1280x1024x24" mono "$EXE"; fi
