#!/usr/bin/env bash
# Installs what the build, the tests and the start command need (Debian packages); quick when they are there.
set -euo pipefail
need=()
for pkg in mono-complete xvfb xauth socat gcc openssl; do
    dpkg -s "$pkg" >/dev/null 2>&1 || need+=("$pkg")
done
if [ ${#need[@]} -gt 0 ]; then
    SUDO=""; [ "$(id -u)" -ne 0 ] && SUDO="sudo"
    $SUDO env DEBIAN_FRONTEND=noninteractive apt-get update -q
    $SUDO env DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${need[@]}"
fi
