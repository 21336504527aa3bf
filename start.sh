#!/bin/sh
# Builds melreLia and starts it with the stand-ins of stubs/: the web app's server on 127.0.0.1:8765,
# the browser engine, kernel32, the desktop's opener and pdf2img.exe. Type a link's target and Enter.
cd "$(dirname "$0")" || exit 1
dotnet build -v q -nologo stubs >/dev/null && dotnet build -v q -nologo src >/dev/null || exit 1
python3 -m http.server 8765 --bind 127.0.0.1 -d stubs/webapp >/dev/null 2>&1 &
server=$!
trap "kill $server 2>/dev/null" EXIT
export MONO_BROWSER_ENGINE=webkit MONO_IOMAP=all MONO_PATH="$PWD/stubs/bin" LD_LIBRARY_PATH="$PWD/stubs/bin" PATH="$PWD/stubs:$PATH"
if [ -n "$DISPLAY" ]; then mono src/bin/Debug/net48/melreLia.exe; else xvfb-run -a mono src/bin/Debug/net48/melreLia.exe; fi
