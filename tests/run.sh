#!/usr/bin/env bash
# Builds everything and runs the tests under Mono, on a display, with the serial cable.
set -eu
xunit=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
source "$(dirname "$0")/../stubs/setup.sh"
HOME=$(mktemp -d) mono "$xunit" tests/bin/Debug/net48/XBEEPCDIYRemote.Tests.dll -parallel none -noshadow
