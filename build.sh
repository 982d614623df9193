#!/usr/bin/env bash
# Builds every part, then runs every test.   usage: bash build.sh
set -euo pipefail
cd "$(dirname "$0")"
for project in 001_CSharp/CSharp.csproj 002_VBNet/ImagePages/ImagePages.csproj 002_VBNet/Sieve/Sieve.vbproj \
               001_CSharp/tests/CSharp.Tests.csproj 002_VBNet/tests/VBNet.Tests.vbproj; do
  dotnet build -nologo -v q "$project"
done
# The VirtualXML stand-in and its taxpayer list, beside App.exe (and the tests' copy of it).
site_bin=002_VBNet/src/VBNet/bin
gcc -shared -fPIC -O2 -o $site_bin/libVirtualXML.so stubs/VirtualXML/*.c -lcrypto
cp stubs/VirtualXML/contribuyentes.txt $site_bin/
cp $site_bin/libVirtualXML.so $site_bin/contribuyentes.txt 002_VBNet/tests/bin/
# Form1's working folder, with the test CSD pair.
bash stubs/VirtualXML/csd.sh 002_VBNet/work

export MONO_IOMAP=all
xunit=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
mono $xunit 001_CSharp/tests/bin/CSharp.Tests.dll -noshadow
xvfb-run -a mono $xunit 002_VBNet/tests/bin/VBNet.Tests.dll -noshadow
