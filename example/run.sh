#!/usr/bin/env bash
# Starts the stamping stand-in, runs the example against it, then stops the stand-in.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/setup.sh
dotnet build example/Example.vbproj -v q -nologo
dotnet build stubs/ServiciosLocales/ServiciosLocales.vbproj -v q -nologo
mono stubs/ServiciosLocales/bin/Debug/net48/ServiciosLocales.exe 8093 apikey-pruebas-local \
  "$PWD/src/xslt/cadenaoriginal.xslt" "$PWD/stubs/certs/pac.pfx" > /dev/null &
servidor=$!
trap 'kill $servidor' EXIT
until (echo > /dev/tcp/127.0.0.1/8093) 2>/dev/null; do sleep 0.2; done
cd example/bin/Debug/net48
mono Example.exe
