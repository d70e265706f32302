#!/usr/bin/env bash
# STAND-IN for the TIU, its engine and its remote (TIUStandIn/TIUStandIn.vb says what it does):
# joins the stand-in to a pseudo-terminal at LINK, a port name that the loader's port scan lists,
# and starts it again each time the loader closes the port, which ends socat.
# Usage, after stubs/build.sh: stubs/tiu-standin.sh [LINK] [stand-in options]   (LINK: /dev/ttyUSB0)
here=$(cd "$(dirname "$0")" && pwd)
link=/dev/ttyUSB0
case "$1" in /*) link=$1; shift;; esac
while true; do
  socat PTY,link="$link",raw,echo=0 "EXEC:mono $here/TIUStandIn/bin/Debug/net48/TIUStandIn.exe ${*//,/\\,}"
  sleep 0.2
done
