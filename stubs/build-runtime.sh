#!/usr/bin/env bash
# Builds the stand-in meter (SkCommIo.c) and the SDK, and lays out a stand-in runtime folder
# outside the repository: C7000_SDK.dll, its Mono .config and SkCommIo.dll. The device-manager
# stand-ins libsetupapi.so and libcfgmgr32.so stay in stubs/build for LD_LIBRARY_PATH.
# Usage: stubs/build-runtime.sh [runtime folder]   (default: $HOME/elbera-c7000-standin-runtime)
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
runtime="${1:-${C7000_STANDIN_RUNTIME:-$HOME/elbera-c7000-standin-runtime}}"
mkdir -p "$here/build" "$runtime"
gcc -shared -fPIC -O2 -Wall -o "$here/build/SkCommIo.dll" "$here/SkCommIo.c" -lm
cp "$here/build/SkCommIo.dll" "$here/build/libsetupapi.so"
cp "$here/build/SkCommIo.dll" "$here/build/libcfgmgr32.so"
dotnet build "$here/../C7000/src/C7000.vbproj" -nologo -v q -c Release >/dev/null
cp "$here/../C7000/src/bin/Release/net48/C7000_SDK.dll" "$here/C7000_SDK.dll.config" "$here/build/SkCommIo.dll" "$runtime/"
echo "$runtime"
