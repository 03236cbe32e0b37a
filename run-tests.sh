#!/bin/sh
# Builds the Win32 stand-in, the engine and its tests, then runs the tests under Mono in Xvfb.
set -e
cd "$(dirname "$0")"
make -s -C stubs/win32
dotnet build tests/MyControlEngine.Tests.vbproj -c Release -nologo -v quiet
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
MONO_CONFIG="$PWD/stubs/win32/out/mono.config" xvfb-run -a -s "-screen 0 1024x768x24" \
    mono "$runner" tests/bin/Release/net48/MyControlEngine.Tests.dll -noappdomain
