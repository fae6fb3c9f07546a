#!/bin/bash
# Builds every project of VelmeVik.sln and runs all the tests under Mono (windows under Xvfb).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build VelmeVik.sln -nologo -v q
RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
MONO_IOMAP=all MONO_ENV_OPTIONS=--debug xvfb-run -a mono "$RUNNER" tests/*/bin/Debug/*.Tests.dll -noshadow -parallel none
