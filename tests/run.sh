#!/usr/bin/env bash
# Builds the program and runs its tests under mono, with a display of their own (xvfb, with the
# openbox window manager so that a window can be minimised) and a HOME of their own, so the
# tests' settings stay out of the user's registry.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/JKImportROETSY.Tests.vbproj -nologo -v q
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
export HOME=$(mktemp -d) LANG=pl_PL.UTF-8 MONO_IOMAP=all
xvfb-run -a bash -c 'openbox >/dev/null 2>&1 & sleep 2; exec mono "$@"' mono "$runner" \
    tests/bin/Debug/net48/JKImportROETSY.Tests.dll -parallel none -noshadow "$@"
