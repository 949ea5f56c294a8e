#!/usr/bin/env bash
# Builds everything, starts a test copy of the site (with the test-only licence module) on its
# own port and database, and runs all tests.
set -e
cd "$(dirname "$0")"
./build.sh tests/LicenseModule/TestLicenseModule.vbproj tests/LicensingTests/LicensingTests.vbproj tests/Queries2Tests/Queries2Tests.csproj
site=/tmp/licensing-test-web
rm -rf "$site" && cp -r web "$site"
cp tests/LicenseModule/bin/TestLicenseModule.dll "$site/bin/"
sed -i 's#</system.web>#<httpModules><add name="TestLicence" type="TestLicenseModule, TestLicenseModule" /></httpModules></system.web>#; s/Database=autoprov;/Database=autoprov_test;/' "$site/web.config"
WEB_ROOT=$site SITE_PORT=8081 FCGI_PORT=9001 DB_NAME=autoprov_test DB_FRESH=1 ./start.sh >/dev/null
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
set +e
MONO_IOMAP=all mono "$runner" tests/LicensingTests/bin/LicensingTests.dll tests/Queries2Tests/bin/Queries2Tests.dll -noshadow -parallel none | tee /tmp/licensing-tests.log
rc=${PIPESTATUS[0]}
awk '/Total:/ { gsub(",", ""); for (i = 1; i < NF; i++) { if ($i == "Total:") t += $(i+1); if ($i == "Failed:" || $i == "Errors:") f += $(i+1) } }
     END { printf "%d passed, %d failed\n", t - f, f }' /tmp/licensing-tests.log
exit $rc
