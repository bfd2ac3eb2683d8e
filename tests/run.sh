#!/usr/bin/env bash
# Loads the example database, builds everything and runs the tests under Mono, headless.
set -euo pipefail
cd "$(dirname "$0")/.."
bash example/database.sh
dotnet build SubSonic.slnx
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/SubSonic.Tests/bin/Debug/net48/SubSonic.Tests.dll
