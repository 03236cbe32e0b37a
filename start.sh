#!/bin/sh
# Builds the Win32 stand-in and the engine, then starts the demo window Form3 under Mono.
set -e
cd "$(dirname "$0")"
make -s -C stubs/win32
dotnet build src/MyControlEngine.vbproj -c Release -nologo -v quiet
MONO_CONFIG="$PWD/stubs/win32/out/mono.config" mono src/bin/Release/net48/MyControlEngine.exe
