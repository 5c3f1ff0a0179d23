#!/usr/bin/env bash
# Builds the programs and their tests, then runs every test under a fresh X display, in a HOME and
# a machine registry of their own. Prints the runner's summary; exits non-zero on any failure.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/Tests.vbproj -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
home=$(mktemp -d)
export HOME="$home" MONO_REGISTRY_PATH="$home/machine-registry" MONO_IOMAP=all
xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -noappdomain
