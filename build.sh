#!/bin/bash
# Builds every project in order (UtilityLibrary, BXMCSDBLayer -> svcms -> BXCMSCore -> WebSite -> the
# web application BXCMS with the stand-ins; BXCMSCLIENT and the example customer site; the tests).
set -e
cd "$(dirname "$0")"
for p in BXCMS/App.vbproj BXCMSCLIENT/BXCMSCLIENT.vbproj examples/customer/Customer.vbproj tests/Tests.vbproj; do
  dotnet build "$p" -nologo -v q -clp:ErrorsOnly
done
