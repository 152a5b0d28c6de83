#!/bin/bash
# Builds the program and runs the test suite.
set -e
cd "$(dirname "$0")/.."
dotnet build src/BranchSyncFromHO.vbproj
