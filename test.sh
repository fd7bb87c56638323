#!/usr/bin/env bash
# Builds everything and runs every test: the companion's --self-test, the SDK's VB tests and
# example, and the companion's C# tests, all against the stand-in runtime. Exits non-zero on any
# failure and ends with the total "N passed, N failed". Runs as root: the driver download
# stand-in (stubs/driver-download-standin.sh) edits /etc/hosts while the C# tests run.
set -uo pipefail
cd "$(dirname "$0")"
./build.sh || exit 1
export C7000_STANDIN_RUNTIME="${C7000_STANDIN_RUNTIME:-$HOME/elbera-c7000-standin-runtime}"
export LD_LIBRARY_PATH="$PWD/stubs/build${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
passed=0 failed=0 log="$(mktemp)"

count() { # adds a runner's closing "N passed, N failed" line, or one failure when it has none
    local line
    line="$(grep -E '^[0-9]+ passed, [0-9]+ failed' "$log" | tail -1)"
    if [ -n "$line" ]; then
        passed=$((passed + ${line%% *}))
        line="${line#*, }"
        failed=$((failed + ${line%% *}))
    fi
    if [ "$1" -ne 0 ] && { [ -z "$line" ] || [ "${line%% *}" -eq 0 ]; }; then failed=$((failed + 1)); fi
}

companion=ElbeRa.C7000.Companion/src/bin/Release/net48
mono "$companion/ElbeRa.C7000.Companion.exe" --self-test | tee "$log"
status=$?
grep -qx "Companion self-test passed." "$log" && [ $status -eq 0 ] && passed=$((passed + 1)) || failed=$((failed + 1))

(cd C7000/tests/bin/Release/net48 && mono C7000.Tests.exe) | tee "$log"; count "${PIPESTATUS[0]}"
(cd C7000/example/bin/Release/net48 && mono C7000.Example.exe) | tee "$log"
grep -q "^SK_Disconnect: SUCCESS" "$log" && passed=$((passed + 1)) || failed=$((failed + 1))
stubs/driver-download-standin.sh start
trap 'stubs/driver-download-standin.sh stop' EXIT
(cd ElbeRa.C7000.Companion/tests/bin/Release/net48 && xvfb-run -a mono ElbeRa.C7000.Companion.Tests.exe) | tee "$log"; count "${PIPESTATUS[0]}"

rm -f "$log"
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
