#!/bin/bash
# Builds every part in order (017, 006 -> 016 -> 007 -> 015 -> web application with the stand-ins;
# 004 and the example customer site; the tests).
set -e
cd "$(dirname "$0")"
for p in 011_part/src/App.vbproj 004_BXCMSCLIENT/src/BXCMSCLIENT.vbproj examples/customer/Customer.vbproj tests/Tests.vbproj; do
  dotnet build "$p" -nologo -v q -clp:ErrorsOnly
done
