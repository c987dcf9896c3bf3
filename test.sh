#!/usr/bin/env bash
# Builds the library and its tests, starts the licence server stand-in and runs all the tests on
# Xvfb, with the stand-in as the process's proxy.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -v q --nologo tests/ElviNix.Tests.vbproj
. stubs/standin.sh
http_proxy=http://127.0.0.1:$STANDIN_PORT xvfb-run -a dotnet test --no-build tests/ElviNix.Tests.vbproj
