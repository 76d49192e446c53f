#!/usr/bin/env bash
# Builds everything, starts the back end and its stand-ins, runs the tests, then stops them all.
set -e
cd "$(dirname "$0")"
trap 'bash ./stop.sh' EXIT
bash ./start.sh
dotnet test tests/Backend.Tests/Backend.Tests.vbproj -nologo
