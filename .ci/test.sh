#!/usr/bin/env bash
# Installs what the build and tests need, builds every project and runs every test.
# Ends with the line "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
pkgs="mono-complete xvfb xauth python3-aiosmtpd fonts-dejavu-core"
if ! dpkg -s $pkgs >/dev/null 2>&1; then
  SUDO=""; [ "$(id -u)" -ne 0 ] && SUDO="sudo"
  $SUDO apt-get update -qq && DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y -qq $pkgs >/dev/null || { echo "0 passed, 1 failed"; exit 1; }
fi
dotnet build EmailEngine.sln -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
runner=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472)/xunit.console.exe
# -noreset: else Xvfb resets whenever its last client (a test's engine process) leaves, refusing connections meanwhile.
passed=0; failed=0; rc=0
for dll in 001_EmailEngine/tests/bin/Debug/net48/EmailEngine.Tests.dll \
           002_EmailEngineMonitor/tests/bin/Debug/net48/EmailEngineMonitor.Tests.dll \
           003_MelroVex/tests/bin/Debug/net48/MelroVex.Tests.dll; do
  [ -f "$dll" ] || continue
  xml=$(mktemp)
  MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" mono "$runner" "$dll" -parallel none -xml "$xml" || rc=1
  p=$(grep -o '<assembly [^>]*' "$xml" | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*' | head -1)
  f=$(grep -o '<assembly [^>]*' "$xml" | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*' | head -1)
  [ -n "$p" ] || { p=0; f=$((${f:-0} + 1)); }
  passed=$((passed + p)); failed=$((failed + ${f:-0})); rm -f "$xml"
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$rc" -eq 0 ]
