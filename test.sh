#!/bin/bash
# Builds every project of VelmeVik.sln and runs all its test projects under Mono (windows under Xvfb).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build VelmeVik.sln -nologo -v q
RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
TESTS=$(grep -oE 'tests\\[A-Za-z.]+\\[A-Za-z.]+\.Tests\.vbproj' VelmeVik.sln | sed -E 's#tests\\([^\\]+)\\(.+)\.vbproj#tests/\1/bin/Debug/\2.dll#')
# Each test assembly in a Mono process of its own (one display for all): one long process over all
# of them met Mono's own fault ("Recursive type definition detected") loading a later assembly's types.
MONO_IOMAP=all MONO_ENV_OPTIONS=--debug xvfb-run -a -n $((100 + RANDOM % 800)) bash -c '
FAILED=0
for TEST in "${@:2}"; do mono "$1" "$TEST" -noshadow -parallel none || FAILED=1; done
exit $FAILED' bash "$RUNNER" $TESTS
