#!/usr/bin/env bash
# Builds every part: the SDK, the companion with its USB helper, the SDK's example
# and tests, the companion's tests, and the stand-in runtime (stubs/build-runtime.sh).
set -euo pipefail
cd "$(dirname "$0")"
stubs/build-runtime.sh >/dev/null
for project in \
    C7000/example/C7000.Example.vbproj \
    C7000/tests/C7000.Tests.vbproj \
    ElbeRa.C7000.Companion/tests/ElbeRa.C7000.Companion.Tests.csproj; do
    dotnet build "$project" -nologo -v q -c Release
done
