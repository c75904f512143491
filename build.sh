#!/bin/sh
# Builds the library, the program, the stand-ins in stubs/ and the tests, then runs all tests
# under Mono (in Xvfb, as some tests open forms; the serial tests need stubs/ptymodem.c preloaded).
set -e
cd "$(dirname "$0")"
mkdir -p stubs/bin
gcc -shared -fPIC -O2 -o stubs/bin/libSLABHIDtoUART.so stubs/SLABHIDtoUART.c
gcc -DPTY_SERVER -O2 -o stubs/bin/meter-pty stubs/SLABHIDtoUART.c
gcc -shared -fPIC -O2 -o stubs/bin/libptymodem.so stubs/ptymodem.c -ldl
dotnet build 002_TeldaLorPcLink/tests
dotnet build 001_Teldalor/tests
xvfb-run -a env LD_PRELOAD="$PWD/stubs/bin/libptymodem.so" mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
    002_TeldaLorPcLink/tests/bin/Debug/net48/TeldaLorPcLink.Tests.dll \
    001_Teldalor/tests/bin/Debug/net48/Teldalor.Tests.dll -noshadow
