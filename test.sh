#!/bin/sh
# Builds melreLia, its stand-ins and its tests, then runs the tests under Mono with the stand-ins of stubs/.
cd "$(dirname "$0")" || exit 1
dotnet build -v q -nologo tests || exit 1
python3 -m http.server 8765 --bind 127.0.0.1 -d stubs/webapp >/dev/null 2>&1 &
server=$!
trap "kill $server 2>/dev/null" EXIT
sleep 1
export MONO_BROWSER_ENGINE=webkit MONO_IOMAP=all LD_LIBRARY_PATH="$PWD/stubs/bin" PATH="$PWD/stubs:$PATH"
xvfb-run -a mono tests/bin/Debug/net48/xunit.console.exe tests/bin/Debug/net48/melreLia.Tests.dll -noshadow </dev/null
