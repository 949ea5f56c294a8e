#!/usr/bin/env bash
# Builds every project; the site's assemblies go to web/bin.
set -e
cd "$(dirname "$0")"
for p in 001_part/src/Queries2.csproj 002_part/src/App.vbproj 003_part/src/App.vbproj example/Queries2Example.csproj "$@"; do
  dotnet build -nologo -v q -clp:NoSummary\;ErrorsOnly "$p"
done
