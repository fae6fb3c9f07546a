#!/bin/bash
# Builds every project of VelmeVik.sln and runs all its test projects under Mono (windows under Xvfb).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build VelmeVik.sln -nologo -v q
RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
TESTS=$(grep -oE 'tests\\[A-Za-z.]+\\[A-Za-z.]+\.Tests\.vbproj' VelmeVik.sln | sed -E 's#tests\\([^\\]+)\\(.+)\.vbproj#tests/\1/bin/Debug/\2.dll#')
# Each test assembly in a Mono process of its own (one display for all): one long process over all
# of them met Mono's own fault ("Recursive type definition detected") loading a later assembly's types.
# A process killed by a signal or timed out runs its assembly once more: Mono's finalizer met a double
# free in libgdiplus deleting a font (rarely, during IxvoNix's run or after its last test), and its crash
# dump then waited for ever (a SIGTERM does not end it; the KILL 30 s later does).
# -noreset: by default Xvfb resets when its last client leaves, and an assembly whose process started
# during that reset could not open the display (all its tests then failed at once).
MONO_IOMAP=all MONO_ENV_OPTIONS=--debug xvfb-run -a -n $((100 + RANDOM % 800)) -s "-screen 0 1280x1024x24 -noreset" bash -c '
FAILED=0
for TEST in "${@:2}"; do
    for TRY in 1 2; do
        timeout -k 30 1500 mono "$1" "$TEST" -noshadow -parallel none; RC=$?
        [ $RC -gt 123 ] || break
    done
    [ $RC -eq 0 ] || FAILED=1
done
exit $FAILED' bash "$RUNNER" $TESTS
