#!/bin/sh
# Start command. Stand-in for the main product that starts Zenvitor: builds it if needed and runs
# stubs/MainProduct.vb, which lays out an installed product, serves the update package on 127.0.0.1,
# writes the command XML and starts Zenvitor with it under the running X display ($DISPLAY).
# Usage: stubs/start.sh [incremental|full] [ad]
set -e
cd "$(dirname "$0")"
dotnet build MainProduct.vbproj -c Release -nologo -v q
exec mono bin/Release/net48/MainProduct.exe "${1:-incremental}" ${2:+"$2"}
