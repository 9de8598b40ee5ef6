#!/usr/bin/env bash
# Starts the program with its stand-ins, then runs the XBee and robot stand-in in the
# foreground; its arguments are the remote nodes (MY NI ...). Ending it ends the rest.
set -eu
source "$(dirname "$0")/stubs/setup.sh"
mono src/bin/Debug/net48/XBEEPCDIYRemote.exe &
mono stubs/XBeeStandIn/bin/Debug/net48/XBeeStandIn.exe /tmp/xbee "$@"
