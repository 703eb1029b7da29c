#!/bin/sh
# Builds every part, then runs every test under Mono on a virtual display with a window manager
# (the forms start their work when they are activated). Ends with the line "N passed, N failed".
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
if [ "$1" != "--tests" ]; then
    dotnet build RMSExpress.slnx -nologo -v q
    exec xvfb-run -a -s "-screen 0 1280x1024x24" sh -c 'openbox >/dev/null 2>&1 & sleep 1; exec ./build.sh --tests'
fi
RUNNER=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
: > test-results.txt
for tests in 001_Autoupdate/tests/bin/Debug/net48/Autoupdate.Tests.dll \
             002_ViterbiEncoderLibrary/tests/bin/Debug/net48/ViterbiEncoderLibrary.Tests.dll \
             004_RMSExpress/tests/bin/Debug/net48/RMSExpress.Tests.dll; do
    # A test folder that holds its own copy of the runner is run with it (the program under test
    # keeps its data beside the executable that runs it).
    runner="$(dirname "$tests")/xunit.console.exe"
    [ -f "$runner" ] || runner="$RUNNER"
    mono "$runner" "$tests" -noshadow -parallel none > test-output.txt 2>&1 || true
    cat test-output.txt
    # A run that ended before its summary (the runner's process ended) counts as one failure.
    grep "Total: [0-9]*, Errors:" test-output.txt >> test-results.txt || echo "$tests Total: 1, Errors: 1, Failed: 0, Skipped: 0" >> test-results.txt
done
awk '/Total: [0-9]+, Errors:/ { gsub(",", ""); for (i = 1; i <= NF; i++) { if ($i == "Total:") t += $(i+1); if ($i == "Errors:" || $i == "Failed:") f += $(i+1); if ($i == "Skipped:") s += $(i+1) } }
     END { printf "%d passed, %d failed\n", t - f - s, f; exit (f > 0 || t == 0) }' test-results.txt
