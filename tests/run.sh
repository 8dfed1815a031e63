#!/usr/bin/env bash
# Builds every project and runs every test under Mono and Xvfb; ends with "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build MasterKey.slnx -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
pkgs=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
out=$(mktemp)
setsid xvfb-run -a mono "$pkgs/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/bin/Debug/net48/MasterKey.Tests.dll -parallel none -noshadow >"$out" 2>&1 &
pid=$!
# Mono sometimes never returns from unloading the tests' AppDomain after the summary is printed:
# once the summary is there, the runner gets 30 seconds to end before it is stopped.
waited=0
while kill -0 "$pid" 2>/dev/null; do
    if grep -q 'TEST EXECUTION SUMMARY' "$out"; then
        waited=$((waited + 1))
        [ "$waited" -gt 30 ] && { kill -9 -- -"$pid" 2>/dev/null; break; }
    fi
    sleep 1
done
wait "$pid" 2>/dev/null
cat "$out"
line=$(grep -Eo 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' "$out" | tail -n 1)
rm -f "$out"
read -r total errors failed skipped < <(echo "$line" | grep -Eo '[0-9]+' | tr '\n' ' ')
[ -n "${total:-}" ] || { echo "0 passed, 1 failed"; exit 1; }
echo "$((total - errors - failed - skipped)) passed, $((failed + errors)) failed"
[ "$total" -gt 0 ] && [ $((failed + errors)) -eq 0 ]
