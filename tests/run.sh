#!/bin/bash
# Builds and runs every test: sets up the database (db/setup.sh) and runs the xunit project.
set -euo pipefail
cd "$(dirname "$0")/.."
bash db/setup.sh
dotnet test tests/FinacleIntegration.Tests.vbproj
