#!/bin/sh
# Builds the library, its stand-ins, the example and the tests, then runs the tests under mono
# in a virtual display with a window manager (the progress form needs one to start a load).
set -e
cd "$(dirname "$0")"
dotnet build tests/GAMSFileReaderNET.Tests.vbproj
dotnet build example/Example.vbproj
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
MONO_IOMAP=all xvfb-run -a sh -c "openbox & sleep 1; mono '$runner' tests/bin/Debug/net48/GAMSFileReaderNET.Tests.dll -parallel none -noshadow"
