#!/usr/bin/env bash
# Starts the site and its stand-ins (start.sh), then runs the tests against them.
set -euo pipefail
cd "$(dirname "$0")"
./start.sh
dotnet test tests
