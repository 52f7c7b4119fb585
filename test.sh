#!/usr/bin/env bash
# Builds both parts with their tests and stand-ins, then runs every test under Mono on an X display.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p stubs/ModemLines/bin
gcc -shared -fPIC -o stubs/ModemLines/bin/libmodemlines.so stubs/ModemLines/modemlines.c -ldl
for p in stubs/RS485Bus 001_RS485Loader/RS485Loader.Tests 002_TorviMex/TorviMex.Tests 002_TorviMex/Example; do
  dotnet build "$p" -v q -nologo
done
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
# faketime puts the clock 25 days on, so the tick count is past 2^31 ms and negative, as on a machine up
# that long, which every bus exchange must bear.
xvfb-run -a -s "-screen 0 1280x1024x24" env LD_PRELOAD="$PWD/stubs/ModemLines/bin/libmodemlines.so" faketime -f +25d mono "$runner" \
  001_RS485Loader/RS485Loader.Tests/bin/Debug/net48/RS485Loader.Tests.dll \
  002_TorviMex/TorviMex.Tests/bin/Debug/net48/TorviMex.Tests.dll
