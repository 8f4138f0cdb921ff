#!/bin/bash
# Builds and runs every test: sets up the database (db/setup.sh) and runs the xunit project.
set -euo pipefail
cd "$(dirname "$0")/.."
bash db/setup.sh 2>&1 | grep -v NOTICE || true
dotnet test tests/FinacleIntegration.Tests.vbproj
