#!/usr/bin/env bash
# Builds the add-in, its stand-ins (stubs/), the host program and the tests into out/.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p out
gcc -shared -fPIC -o out/libshortpath.so stubs/native/shortpath.c
for p in stubs/Office/Office.vbproj src/OutlookIntegration2010.vbproj stubs/DmsServer/DmsServer.vbproj \
         stubs/TransferAgent/TransferAgent.vbproj stubs/Host/Host.vbproj tests/Tests.vbproj; do
  dotnet build "$p" -c Release -o out -nologo -v q
done
