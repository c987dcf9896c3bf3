#!/usr/bin/env bash
# Runs the example caller against the licence server stand-in: ./example.sh MEMBER ARGS...
# Forms go to $DISPLAY when it is set, else to an Xvfb on display :99 that any local client may answer.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -v q --nologo examples/Example.vbproj >/dev/null
. stubs/standin.sh
export http_proxy=http://127.0.0.1:$STANDIN_PORT
if [ -n "${DISPLAY:-}" ]; then
  mono examples/bin/Debug/net48/Example.exe "$@"
else
  xvfb-run -n 99 -s "-ac -screen 0 1024x768x24" mono examples/bin/Debug/net48/Example.exe "$@"
fi
