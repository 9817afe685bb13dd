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
# The tests keep their user settings, registry, scheduled tasks and installed files in folders
# of their own, away from the user's.
HOME="$(mktemp -d)"
TMPDIR="$(mktemp -d)"
export HOME TMPDIR
# The Task Scheduler stand-in, as the start command has it.
export PATH="$PWD/stubs/schtasks/path:$PATH"
if [ -n "${DISPLAY:-}" ]; then
    mono "$runner" $dlls -noshadow -parallel none "$@"
else
    xvfb-run -a mono "$runner" $dlls -noshadow -parallel none "$@"
fi
