#!/bin/bash
# Builds everything, starts what the tests need, runs every test and stops what it started.
set -e
cd "$(dirname "$0")"
dotnet build Enterprise.slnx
dotnet test Enterprise.slnx --no-build
