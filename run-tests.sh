#!/usr/bin/env bash
# Builds every part in the build (PaymentEngine.sln) and runs the xunit tests under Mono;
# windows open on a virtual display (Xvfb) when there is no DISPLAY.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build PaymentEngine.sln -c Release -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
tests=(mono "$runner" tests/PaymentEngine.Tests/bin/Release/net48/PaymentEngine.Tests.dll -noshadow "$@")
if [ -n "${DISPLAY:-}" ]; then "${tests[@]}"; else xvfb-run -a -s "-screen 0 1280x1024x24" "${tests[@]}"; fi
