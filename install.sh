#!/bin/sh
# Builds Ser2Kyb and puts it, with what it loads and the stand-ins of the device, into /windows,
# where the program starts them from.
set -e
cd "$(dirname "$0")"
dotnet build src -c Release -o build
# The soname lets a copy started as \windows\ser2kyb.exe find the preloaded library by name.
gcc -shared -fPIC -O2 -Wl,-soname,libcoredll.so -o build/libcoredll.so stubs/coredll.c -ldl
mkdir -p /windows
cp build/Ser2Kyb.exe /windows/ser2kyb.exe
cp build/OpenNETCF.dll build/libcoredll.so stubs/msr_on.exe stubs/msr_off.exe /windows/
