#!/usr/bin/env bash
# Builds DorvaLia, its stand-ins (gcc for the C parts) and the tests.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$root/build"
gcc -Wall -O2 -shared -fPIC -o "$root/build/libkernel32.so" "$root/stubs/kernel32/kernel32.c" -ldl
gcc -Wall -O2 -shared -fPIC -o "$root/build/DorvaLia64.dll" "$root/stubs/Redemption/DorvaLia64.c" -ldl
dotnet build "$root/stubs/FrontEnd/FrontEnd.vbproj" -nologo -v q
dotnet build "$root/tests/DorvaLia.Tests.vbproj" -nologo -v q
