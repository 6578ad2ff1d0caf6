#!/bin/bash
# Starts BriveRex here with its stand-ins: builds the program and stubs/, puts the adb and
# scrcpy stand-ins in the program's scrcpy folder, starts the support server stand-in on
# localhost (port SERVIDOR_PUERTO, 5080) and the desktop stand-in on PATH, then runs the
# program under mono (under xvfb-run when there is no display).
set -e
cd "$(dirname "$0")/.."
for p in stubs/*/*.vbproj; do dotnet build "$p" -nologo -v q -clp:ErrorsOnly; done
dotnet build src/BriveRex.vbproj -nologo -v q -clp:ErrorsOnly
programa=src/bin/Debug/net48
mkdir -p $programa/scrcpy
for s in adb scrcpy; do [ -d stubs/$s/bin/Debug/net48 ] && cp -r stubs/$s/bin/Debug/net48/. $programa/scrcpy/; done
if [ -e stubs/servidor/bin/Debug/net48/servidor.exe ]; then
    (cd stubs/servidor/bin/Debug/net48 && exec mono servidor.exe "${SERVIDOR_PUERTO:-5080}" < /dev/null >> servidor.log 2>&1) &
    trap "kill $! 2>/dev/null" EXIT
fi
[ -d stubs/escritorio/bin/Debug/net48 ] && export PATH="$PWD/stubs/escritorio/bin/Debug/net48:$PATH"
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then xvfb-run -a -s "-screen 0 1366x900x24" mono $programa/BriveRex.exe "$@"; else mono $programa/BriveRex.exe "$@"; fi
