#!/usr/bin/env bash
# Builds the library and the tests, starts the stand-ins, runs every test under Xvfb.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
cd "$top"
bash stubs/start.sh
dotnet build -nologo -v q -clp:ErrorsOnly tests/ImportarDUIService.Tests.vbproj
paquetes=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
export LANG=C.UTF-8
set +e
xvfb-run -a mono "$paquetes/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
  tests/bin/Debug/net48/ImportarDUIService.Tests.dll -noappdomain -parallel none | tee /tmp/importardui-tests.log
estado=${PIPESTATUS[0]}
set -e
grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' /tmp/importardui-tests.log \
  | awk -F'[:,] *' '{print ($2 - $4 - $6) " passed, " ($4 + $6) " failed"}'
exit "$estado"
