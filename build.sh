#!/bin/bash
# Builds every part in order (017, 006 -> 016 -> 007 -> 015 -> web application; 004; the stand-ins; the tests).
set -e
cd "$(dirname "$0")"
for p in 011_part/src/App.vbproj 004_BXCMSCLIENT/src/BXCMSCLIENT.vbproj tests/Tests.vbproj; do
  dotnet build "$p" -nologo -v q -clp:ErrorsOnly
done
