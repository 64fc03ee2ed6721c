#!/usr/bin/env bash
# Builds the logbook and its stand-ins (stubs/), starts the stand-ins and then the program under
# Mono on the current display ($DISPLAY):
# - the HTTP stand-in for the callsign lookup, the callbook download and the QSL card service on
#   127.0.0.1:8765 (App.config's URL_API and URL_UPDATE_CALLBOOK, and "Alamat API" in qslku.cfg,
#   are pointed at it);
# - the stand-in radio, an Icom IC-718 (CI-V address 5E), on /dev/ttyUSB9 (RADIO=yaesu or
#   RADIO=kenwood for the others);
# - the connection check (HostKoneksi) pointed at 127.0.0.1.
set -euo pipefail
cd "$(dirname "$0")"
out="$PWD/out"
dotnet build src/WindowsApplication1.vbproj -nologo -v q -o out/app
dotnet build stubs/StandIn.vbproj -nologo -v q -o out/stubs
sed -i -e 's|key="HostKoneksi" value="[^"]*"|key="HostKoneksi" value="127.0.0.1"|' \
  -e 's|key="URL_API" value="[^"]*"|key="URL_API" value="http://127.0.0.1:8765/aa/proxy.php?callsign={0}"|' \
  -e 's|key="URL_UPDATE_CALLBOOK" value="[^"]*"|key="URL_UPDATE_CALLBOOK" value="http://127.0.0.1:8765/db/callbook.csv"|' \
  out/app/WindowsApplication1.exe.config
qsl="${XDG_CONFIG_HOME:-$HOME/.config}/SYRENIXLogger/qslku.cfg"
mkdir -p "$(dirname "$qsl")" && touch "$qsl"
sed -i '/^Api=/d' "$qsl" && echo "Api=http://127.0.0.1:8765/api_receive_qso.php" >> "$qsl"
stubs/mono-pty.sh out/mono.config

# Stand-ins left over from an earlier run go first; these end with this script.
pkill -f "StandIn.exe (server|radio)" || true
pkill -f "socat pty,raw,echo=0,link=/dev/ttyUSB9" || true
trap 'kill $(jobs -p) 2>/dev/null || true' EXIT
mono out/stubs/StandIn.exe server http://127.0.0.1:8765/ > out/server.log 2>&1 &
socat pty,raw,echo=0,link=/dev/ttyUSB9 EXEC:"mono $out/stubs/StandIn.exe radio ${RADIO:-civ} 5E" 2> out/radio.log &
MONO_CONFIG="$out/mono.config" mono out/app/WindowsApplication1.exe
