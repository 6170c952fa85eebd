#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Xvfb on one thread (Windows Forms).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build WinAppEGK.Tests.vbproj -c Release
cd bin/Release/net48
LANG=de_DE.UTF-8 xvfb-run -a -s "-screen 0 1280x1024x24 -dpi 96" mono xunit.console.exe WinAppEGK.Tests.dll -parallel none -maxthreads 1 -noshadow
