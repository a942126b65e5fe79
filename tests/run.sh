#!/usr/bin/env bash
# The test command: installs what is needed, starts the stand-ins, builds and runs the tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/start.sh
dotnet build tests -nologo -v q
export MONO_IOMAP=all ODBCINI="$PWD/stubs/odbc.ini"
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
xvfb-run -a mono "$runner" tests/bin/Debug/net48/JboxSyncTests.dll -parallel none
