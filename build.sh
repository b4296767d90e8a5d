#!/bin/sh
# Builds the add-in, the SOLIDWORKS stand-ins, the start program and the tests into out/;
# with "test", then runs the tests under Xvfb.
set -e
cd "$(dirname "$0")"
dotnet build tests/ZenleTix.Tests.vbproj -o out
dotnet build stubs/SwHost/SwHost.vbproj -o out
gcc -shared -fPIC -o out/libbtm64si.so stubs/btm64si.c
gcc -shared -fPIC -o out/libkernel32.so stubs/kernel32.c
cp stubs/ZenleTix.dll.config out/
if [ "$1" = test ]; then
    cd out && xvfb-run -a mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" ZenleTix.Tests.dll -noshadow
fi
