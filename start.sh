#!/usr/bin/env bash
# Runs the front-end stand-in, which starts DorvaLia under Mono in the caller's working directory
# and sends it the commands read from standard input, one a line. Builds what is missing first.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
frontend="$root/stubs/FrontEnd/bin/Debug/net48/FrontEnd.exe"
for built in "$root/build/libkernel32.so" "$root/build/DorvaLia64.dll" "$frontend" "$root/src/bin/Debug/net48/DorvaLia.exe"; do
  [ -f "$built" ] || { "$root/build.sh" >&2; break; }
done
run=(env LD_PRELOAD="$root/build/libkernel32.so" LD_LIBRARY_PATH="$root/build"
     mono "$frontend" mono --debug "$root/src/bin/Debug/net48/DorvaLia.exe")
if [ -z "${DISPLAY:-}" ]; then exec xvfb-run -a "${run[@]}"; else exec "${run[@]}"; fi
