#!/usr/bin/env bash
# Builds everything, starts the back end and its stand-ins, runs the tests, then stops them all.
set -e
cd "$(dirname "$0")"
trap 'bash ./stop.sh' EXIT
# Each run starts from empty stores, so the schema files and the tests' own data are all there is.
bash ./stop.sh
rm -rf .run/sqldata
bash ./start.sh
dotnet test tests/Backend.Tests/Backend.Tests.vbproj -nologo
