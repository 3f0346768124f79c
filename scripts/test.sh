#!/usr/bin/env bash
# Builds PinPoint and its tests, then runs the tests under Mono on Xvfb with a fresh, empty home folder, so they
# neither read nor change the settings, messages and data folder of the user who runs them.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/PinPoint.Tests -v q -nologo
home=$(mktemp -d)
trap 'rm -rf "$home"' EXIT
DOTNET_CLI_HOME="$HOME" HOME="$home" xvfb-run -a dotnet test tests/PinPoint.Tests --no-build "$@"
