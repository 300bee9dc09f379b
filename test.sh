#!/usr/bin/env bash
# Builds everything, then runs all tests under Xvfb with the Win32 stand-in preloaded.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
"$root/build.sh"
run=(env LD_PRELOAD="$root/build/libkernel32.so" LD_LIBRARY_PATH="$root/build"
     dotnet test "$root/tests/DorvaLia.Tests.vbproj" --no-build -nologo)
if [ -z "${DISPLAY:-}" ]; then xvfb-run -a "${run[@]}"; else "${run[@]}"; fi
