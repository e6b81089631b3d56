#!/usr/bin/env bash
# Starts the stand-ins and opens one dialog as SIAE would: bash example/run.sh kardex|alumnos|grupos
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
cd "$top"
bash stubs/start.sh
dotnet build -nologo -v q -clp:ErrorsOnly example/Example.vbproj
if [ -n "${DISPLAY:-}" ]; then
  mono example/bin/Debug/net48/Example.exe "${1:-kardex}"
else
  xvfb-run -a mono example/bin/Debug/net48/Example.exe "${1:-kardex}"
fi
