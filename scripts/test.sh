#!/usr/bin/env bash
# Builds PinPoint and its tests, then runs the tests under Mono on Xvfb with a fresh, empty home folder, so they
# neither read nor change the settings, messages and data folder of the user who runs them. As scripts/start.sh does, it
# loads the shim that lets Mono's SerialPort open a pseudo-terminal, and sets MONO_IOMAP for the program's "\" paths.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/PinPoint.Tests -v q -nologo
home=$(mktemp -d)
trap 'rm -rf "$home"' EXIT
gcc -shared -fPIC -O2 -o "$home/ptyshim.so" stubs/serial/ptyshim.c -ldl
DOTNET_CLI_HOME="$HOME" HOME="$home" LD_PRELOAD="$home/ptyshim.so" MONO_IOMAP=all xvfb-run -a dotnet test tests/PinPoint.Tests --no-build "$@"
