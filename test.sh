#!/usr/bin/env bash
# Builds everything (library, stand-ins, program, tests) and runs the tests under Mono, inside
# Xvfb where there is no display.   Usage: bash test.sh [folder for the runner's XML results]
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build QuaroRio.sln -c Release -nologo -v q || exit 1
packages="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
runner="${packages%/}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
results=${1:-$(mktemp -d)}
# The tests keep their user settings, registry, scheduled tasks and installed files in folders
# of their own, away from the user's.
HOME="$(mktemp -d)"
TMPDIR="$(mktemp -d)"
export HOME TMPDIR
# The Task Scheduler stand-in, as the start command has it.
export PATH="$PWD/stubs/schtasks/path:$PATH"

if [ -z "${DISPLAY:-}" ]; then
    # One virtual display for the whole run: Xvfb picks a free number and writes it once ready.
    displayfile="$(mktemp)"
    Xvfb -displayfd 3 -screen 0 1280x1024x24 -nolisten tcp -noreset 3>"$displayfile" &
    xvfb=$!
    trap 'kill $xvfb' EXIT
    until [ -s "$displayfile" ]; do kill -0 $xvfb || exit 1; sleep 0.2; done
    export DISPLAY=":$(head -1 "$displayfile")"
fi

run() {
    local dll=$1
    shift
    mono "$runner" "$dll" -noshadow -parallel none -xml "$results/$(basename "$dll" .dll).xml" "$@"
}
run tests/LibraryTests/bin/Release/net48/LibraryTests.dll
# The program's forms and tray icon live on in Mono's Windows Forms until the process ends, so
# they run in the runner's own application domain, which is never unloaded.
run tests/ProgramTests/bin/Release/net48/ProgramTests.dll -noappdomain

# The runner's totals decide: Mono may still fail while it tears Windows Forms down after the
# last test has reported.
status=0
for name in LibraryTests ProgramTests; do
    xml="$results/$name.xml"
    if ! grep -q '<assembly ' "$xml" 2>/dev/null || grep -Eq '<assembly [^>]*(failed|errors)="[1-9]' "$xml"; then
        echo "$name: failed or did not report"
        status=1
    fi
done
exit $status
