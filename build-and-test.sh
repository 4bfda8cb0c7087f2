#!/usr/bin/env bash
# Builds the game, its stand-ins and the tests, then runs the tests under Mono.
# The last line printed is "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"

dotnet build tests/Boxycraft.Tests/Boxycraft.Tests.vbproj -nologo -v q -clp:ErrorsOnly || exit 1

# The runner runs from beside the tests, so that a GameEngine made by a test finds its Resources
# beside the program, as the game does.
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
bin=tests/Boxycraft.Tests/bin/Debug/net48
cp "$packages"/xunit.runner.console/2.9.3/tools/net472/* "$bin"/
log=$(mktemp)
xvfb-run -a -s "-screen 0 1024x768x24" env MONO_IOMAP=all \
    mono "$bin"/xunit.console.exe "$bin"/Boxycraft.Tests.dll -noappdomain 2>&1 | tee "$log"

summary=$(grep -E "^=== TEST EXECUTION SUMMARY ===" -A 5 "$log" | grep -oE "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" | tail -1)
rm -f "$log"
if [ -z "$summary" ]; then echo "0 passed, 1 failed"; exit 1; fi
read -r total errors failed skipped <<<"$(echo "$summary" | grep -oE "[0-9]+" | tr '\n' ' ')"
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
[ "$((failed + errors))" -eq 0 ]
