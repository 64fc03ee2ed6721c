#!/usr/bin/env bash
# Builds the logbook and starts it under Mono on the current display ($DISPLAY),
# with the connection check (HostKoneksi) pointed at this machine.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/WindowsApplication1.vbproj -nologo -v q -o out/app
sed -i 's|key="HostKoneksi" value="[^"]*"|key="HostKoneksi" value="127.0.0.1"|' out/app/WindowsApplication1.exe.config
exec mono out/app/WindowsApplication1.exe
