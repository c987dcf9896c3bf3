#!/usr/bin/env bash
# Builds the library and its tests and runs all the tests.
set -euo pipefail
cd "$(dirname "$0")"
dotnet test tests/ElviNix.Tests.vbproj
