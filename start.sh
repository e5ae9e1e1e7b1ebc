#!/bin/sh
# Starts GardaTia under Mono. Arguments are passed on, e.g.
#   ./start.sh -c "setwd(in=\"/path/in\", out=\"/path/out\"); citation();"
# runs the commands and closes. Each session writes its log, Log_<time>.htm, in the output folder.
here=$(cd "$(dirname "$0")" && pwd)
exe="$here/src/bin/Release/net48/GardaTia.exe"
[ -f "$exe" ] || dotnet build "$here/src/GardaTia.vbproj" -c Release -nologo -v q >&2 || exit 1
export MONO_IOMAP=all
export TEMP="${TEMP:-${TMPDIR:-/tmp}}"
export USERPROFILE="${USERPROFILE:-$HOME}"
if [ -z "$DISPLAY" ]; then
  exec xvfb-run -a mono "$exe" "$@"
fi
exec mono "$exe" "$@"
