#!/usr/bin/env bash
# Builds everything (library, stand-ins, program, tests) and runs the tests under Mono,
# inside Xvfb where there is no display.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build QuaroRio.sln -c Release -nologo -v q
packages="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
runner="${packages%/}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
dlls=$(ls tests/*/bin/Release/net48/*Tests.dll)
if [ -n "${DISPLAY:-}" ]; then
    mono "$runner" $dlls -noshadow -parallel none "$@"
else
    xvfb-run -a mono "$runner" $dlls -noshadow -parallel none "$@"
fi
