#!/bin/bash
# Builds everything and runs all tests under Xvfb (message boxes need a display).
set -e
cd "$(dirname "$0")"
./build.sh
xvfb-run -a dotnet test All.sln --no-build -nologo "$@"
