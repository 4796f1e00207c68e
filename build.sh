#!/bin/sh
# Builds the program, the stand-ins in stubs/ and the tests.
#   ./build.sh test              then runs the tests
#   ./build.sh start ARGUMENT    then starts the program with "base|record|mode|count"
set -e
cd "$(dirname "$0")"
dotnet build tests/WindowsApplication1.Tests.vbproj
for output in src/bin/Debug/net48 tests/bin/Debug/net48; do
    gcc -shared -fPIC -o "$output/libkernel32.so" stubs/kernel32/GetPrivateProfileString.c
done

export MONO_IOMAP=all ODBCSYSINI="$PWD/stubs"
if [ -z "$DISPLAY" ]; then display="xvfb-run -a"; fi
case "$1" in
    test)
        $display mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
            tests/bin/Debug/net48/WindowsApplication1.Tests.exe -noappdomain -parallel none ;;
    start)
        $display mono src/bin/Debug/net48/WindowsApplication1.exe "$2" ;;
esac
