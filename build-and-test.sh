#!/usr/bin/env bash
# Builds every part (through its tests), stand-in and example, then runs every test project under Mono, with Xvfb as
# the display for the windows. Exits non-zero when a build or a test fails.
set -eu
cd "$(dirname "$0")"
export MONO_IOMAP=all
for p in */example/*.vbproj */tests/*.vbproj; do
    [ -f "$p" ] || continue
    dotnet build "$p" -nologo -v quiet -clp:ErrorsOnly
done
# The vendor update server stand-in (loopback, with its hosts entry) for the Updater's tests.
stubs/updateserver/serve.sh start
xvfb=
trap '[ -z "$xvfb" ] || kill $xvfb 2>/dev/null; stubs/updateserver/serve.sh stop' EXIT
if [ -z "${DISPLAY:-}" ]; then
    Xvfb :87 -screen 0 1280x1024x24 >/dev/null 2>&1 &
    xvfb=$!
    export DISPLAY=:87
    sleep 1
fi
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
status=0
for t in */tests/bin/Debug/net48/*.Tests.dll; do
    timeout 1200 mono "$runner" "$t" -parallel none -noshadow || status=1
done
exit $status
