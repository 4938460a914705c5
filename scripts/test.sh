#!/usr/bin/env bash
# Starts the services the tests use, then builds and runs every test project of the solution.
set -euo pipefail
cd "$(dirname "${BASH_SOURCE[0]}")/.."
bash scripts/services.sh
dotnet test Dornetor.sln "$@"
