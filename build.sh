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
# Mono's file dialogs open on ~/Desktop when the program names no folder, and complain if it is missing.
mkdir -p "$HOME/Desktop"
RUNNER=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
: > test-results.txt
for tests in Autoupdate/tests/bin/Debug/net48/Autoupdate.Tests.dll \
             ViterbiEncoderLibrary/tests/bin/Debug/net48/ViterbiEncoderLibrary.Tests.dll \
             RMSExpress/tests/bin/Debug/net48/RMSExpress.Tests.exe; do
    # A test folder that holds its own copy of the runner is run with it (the program under test
    # keeps its data beside the executable that runs it).
    runner="$(dirname "$tests")/xunit.console.exe"
    [ -f "$runner" ] || runner="$RUNNER"
    timeout 1500 mono "$runner" "$tests" -noshadow -parallel none -verbose > test-output.txt 2>&1 || true
    grep -v "^ *at \|^X11 Error\|^  \(Error\|Request\|Resource ID\|Serial\|Hwnd\|Control\):" test-output.txt
    # Counted per test, so a runner that stalls at its end loses nothing; a test that started
    # and never finished counts as failed.
    grep -E "\[(STARTING|FINISHED|FAIL)\]" test-output.txt >> test-results.txt || true
    grep -q "\[STARTING\]" test-output.txt || echo "[STARTING] $tests did not run" >> test-results.txt
done
awk '/\[STARTING\]/ { s++ } /\[FINISHED\]/ { t++ } /\[FAIL\]/ { f++ }
     END { printf "%d passed, %d failed\n", t - f, f + s - t; exit (f + s - t > 0 || t == 0) }' test-results.txt
