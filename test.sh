#!/bin/bash
# Builds everything, starts what the tests need, runs every test and stops what it started.
set -e
cd "$(dirname "$0")"
dotnet build Enterprise.slnx
./host.sh start
trap './host.sh stop' EXIT
xvfb-run -a dotnet test Enterprise.slnx --no-build
