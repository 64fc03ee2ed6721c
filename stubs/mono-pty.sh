#!/usr/bin/env bash
# Writes to $1 a copy of Mono's /etc/mono/config in which SerialPort can open a pseudo-terminal
# (the stand-in radio's port): set_signal, the DTR/RTS ioctl that a pty refuses, goes to libc's
# isatty; the other serial functions stay in libMonoPosixHelper. Used through MONO_CONFIG.
set -euo pipefail
e='<dllentry dll="libc.so.6" name="set_signal" target="isatty"/>'
for f in open_serial close_serial read_serial write_serial poll_serial discard_buffer \
         get_bytes_in_buffer is_baud_rate_legal set_attributes get_signals breakprop; do
  e="$e<dllentry dll=\"libMonoPosixHelper.so\" name=\"$f\" target=\"$f\"/>"
done
sed "s|<dllmap dll=\"MonoPosixHelper\" \(.*\) />|<dllmap dll=\"MonoPosixHelper\" \1>$e</dllmap>|" /etc/mono/config > "$1"
grep -q set_signal "$1"
