#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests with xunit's net48 console under Mono,
# on a virtual display (Xvfb) with a window manager (openbox), so that maximize works.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -c Release
out=bin/Release/net48
# The runner is copied beside the tests, so the settings file the form writes lands there.
cp "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/* "$out"/
timeout 300 xvfb-run -a -s "-screen 0 1280x800x24" bash -c "openbox & sleep 1; mono $out/xunit.console.exe $out/MagDesktopCover.Tests.dll -parallel none"
