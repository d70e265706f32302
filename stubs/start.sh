#!/usr/bin/env bash
# Starts the TIU stand-in at /dev/ttyUSB0 with the given stand-in options, then the loader.
# Example: bash stubs/start.sh --type HO --memory 2 --locked --remote --dir /tmp/tiu
set -e
cd "$(dirname "$0")/.."
bash stubs/build.sh
setsid bash stubs/tiu-standin.sh /dev/ttyUSB0 "$@" &
trap 'kill -- -$!' EXIT
export MONO_IOMAP=all LD_PRELOAD=$PWD/stubs/libptyfix.so
if [ -z "$DISPLAY" ]; then xvfb=(xvfb-run -a); fi
"${xvfb[@]}" mono src/bin/Debug/net48/PelreVel0betaP.exe
