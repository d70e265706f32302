#!/usr/bin/env bash
# Builds the loader, the TIU stand-in and the stand-in's LD_PRELOAD library (ptyfix.c).
set -e
cd "$(dirname "$0")/.."
dotnet build -nologo -v q src/PelreVel0betaP.vbproj
dotnet build -nologo -v q stubs/TIUStandIn/TIUStandIn.vbproj
gcc -shared -fPIC -o stubs/libptyfix.so stubs/ptyfix.c -ldl
