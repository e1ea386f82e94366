#!/bin/bash
# Builds and starts the site and its stand-ins (./start.sh), runs the tests, stops what it started.
cd "$(dirname "$0")"
./start.sh || exit 1
dotnet test tests/Tests.vbproj
status=$?
kill $(cat run/pids)
exit $status
