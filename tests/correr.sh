#!/bin/bash
# Builds the program, its stand-ins and the tests, then runs the tests under mono and Xvfb
# with a home folder of their own. Prints "N passed, F failed" from xunit's summary.
set -e
cd "$(dirname "$0")/.."
for p in stubs/*/*.vbproj; do [ -e "$p" ] && dotnet build "$p" -nologo -v q -clp:ErrorsOnly; done
dotnet build tests/BriveRex.Tests.vbproj -nologo -v q -clp:ErrorsOnly
salida=tests/bin/Debug/net48
mkdir -p $salida/scrcpy
for s in adb scrcpy; do [ -d stubs/$s/bin/Debug/net48 ] && cp -r stubs/$s/bin/Debug/net48/. $salida/scrcpy/; done
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
export HOME=$(mktemp -d) XDG_DATA_HOME= XDG_CONFIG_HOME=
unset XDG_DATA_HOME XDG_CONFIG_HOME
set +e
xvfb-run -a mono "$runner" $salida/BriveRex.Tests.dll -noshadow "$@" | tee $HOME/salida.txt
codigo=${PIPESTATUS[0]}
linea=$(grep -E "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+" $HOME/salida.txt | tail -1)
total=$(echo "$linea" | sed -E 's/.*Total: ([0-9]+).*/\1/'); fallas=$(echo "$linea" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
errores=$(echo "$linea" | sed -E 's/.*Errors: ([0-9]+).*/\1/'); saltadas=$(echo "$linea" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
echo "$((total - fallas - saltadas)) passed, $((fallas + errores)) failed"
exit $codigo
