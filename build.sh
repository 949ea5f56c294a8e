#!/usr/bin/env bash
# Builds every project; the site's assemblies go to web/bin.
set -e
cd "$(dirname "$0")"
for p in queries/Queries2.csproj pages/App.vbproj handlers/App.vbproj example/Queries2Example.csproj "$@"; do
  dotnet build -nologo -v q -clp:NoSummary\;ErrorsOnly "$p"
done
