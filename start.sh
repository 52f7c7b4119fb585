#!/usr/bin/env bash
# Runs RS485Loader under Mono against the RS485 bus stand-in (stubs/RS485Bus) with two boards, one in
# its application and one in its bootloader. Type the printed port path into the loader's port box.
set -euo pipefail
cd "$(dirname "$0")"
port=${RS485BUS_PORT:-/tmp/rs485bus}
mkdir -p stubs/ModemLines/bin
gcc -shared -fPIC -o stubs/ModemLines/bin/libmodemlines.so stubs/ModemLines/modemlines.c -ldl
dotnet build 001_RS485Loader/src -v q -nologo
dotnet build stubs/RS485Bus -v q -nologo
mono stubs/RS485Bus/bin/Debug/net48/RS485Bus.exe link="$port" bus="NANO 485" type=7 \
  search="SCAN <ADD>" jump="BOOT <ADD>" search="AA 01 <ADD> <TYPE> <SN> <CKS>" jump="AA 02 <ADD> <TYPE> <SN> <CKS>" \
  board=1,11223344,NX-APP,APP board=2,55667788,NX-BOOT,BOOT &
bus=$!
trap 'rm -f "$port"; kill $bus 2>/dev/null || true' EXIT
for i in $(seq 100); do [ -e "$port" ] && break; sleep 0.1; done
echo "Port: $port  Boards: 1 APP, 2 BOOT. DORDAREL device type 7. Customize search/jump:"
echo "  text: SCAN <ADD> / BOOT <ADD>   hex: AA 01 <ADD> <TYPE> <SN> <CKS> / AA 02 <ADD> <TYPE> <SN> <CKS>"
LD_PRELOAD="$PWD/stubs/ModemLines/bin/libmodemlines.so" MONO_IOMAP=all \
  mono 001_RS485Loader/src/bin/Debug/net48/RS485Loader.exe
