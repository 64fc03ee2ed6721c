#!/usr/bin/env bash
# Builds and runs the tests under Xvfb; Mono's SerialPort may open the stand-in radio's pty.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p out
stubs/mono-pty.sh out/mono.config
MONO_CONFIG="$PWD/out/mono.config" xvfb-run -a dotnet test tests
