#!/usr/bin/env bash
# Builds every part that is in the build (All.slnx) and the tests, then runs the tests under
# Mono and Xvfb in a GBK locale. The last line is "N passed, N failed".
set -e
cd "$(dirname "$0")"
# native stand-ins (stubs/NativeStandIn): MD5.dll and GrandZip.dll, shared objects under the DLLs' names
mkdir -p bin
gcc -shared -fPIC -O2 -o bin/MD5.dll stubs/NativeStandIn/MD5.c -lcrypto
gcc -shared -fPIC -O2 -o bin/GrandZip.dll stubs/NativeStandIn/GrandZip.c
dotnet build All.slnx -nologo -v q
dotnet build tests/Tests.vbproj -nologo -v q
cp -u "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net452/* bin/
mkdir -p TestResults
rm -f TestResults/results.xml
export MONO_IOMAP=all LANG=zh_CN.GBK LC_ALL=zh_CN.GBK
# bin/ in the library path: a plug-in loaded by its backslash path (App's StartupPath\p8Grand.dll)
# has Mono look for its native DLLs in the folder above bin/, then in the library path
export LD_LIBRARY_PATH="$PWD/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
set +e
# from bin/, App's own working folder. libgdiplus now and then frees a font twice (GdipDeleteFont
# from the finalizer) and Mono hangs in its crash report: a run that ends without results is
# stopped after 10 minutes and run once more.
for attempt in 1 2; do
  (cd bin && timeout -k 10 600 xvfb-run -a -s "-screen 0 1280x1024x24" mono xunit.console.exe Tests.dll -noshadow -parallel none -xml ../TestResults/results.xml)
  rc=$?
  [ -f TestResults/results.xml ] && break
  echo "the test runner ended without results (exit $rc)"
done
set -e
python3 - <<'PY'
import os, xml.etree.ElementTree as E
if not os.path.exists("TestResults/results.xml"):
    print("0 passed, 1 failed"); raise SystemExit
a = E.parse("TestResults/results.xml").getroot().findall("assembly")
p = sum(int(x.get("passed", 0)) for x in a); f = sum(int(x.get("failed", 0)) for x in a)
print(f"{p} passed, {f} failed")
PY
exit $rc
