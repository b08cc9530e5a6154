#!/usr/bin/env bash
# Builds everything and runs all the tests under Mono, windows under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Selravio.slnx
export MONO_IOMAP=all PATH="$PWD/stubs/browser:$PATH"
timeout 1800 xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
  Licensing/tests/bin/Debug/net48/Licensing.Tests.dll \
  JalroMexNET/tests/bin/Debug/net48/JalroMexNET.Tests.dll \
  Zip/tests/bin/Debug/net48/Zip.Tests.dll
