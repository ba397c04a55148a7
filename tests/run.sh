#!/usr/bin/env bash
# Compila el programa y las pruebas, y las ejecuta en Mono bajo Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Tests.vbproj -nologo -v q
runner="$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
MONO_CONFIG="$(bash ../stubs/mono-config)"
export MONO_CONFIG
xvfb-run -a bash -c "openbox & sleep 1; mono $runner bin/Debug/net48/Tests.dll -parallel none"
