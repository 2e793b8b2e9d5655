#!/usr/bin/env bash
# Starts the add-in in the Word stand-in: bash start.sh DOC [COMMAND]...  (no commands: read from stdin)
set -euo pipefail
cd "$(dirname "$0")"
bash scripts/install.sh
dotnet build stubs/WordHost/WordHost.vbproj -nologo -v q -clp:ErrorsOnly >&2
bash stubs/server/start.sh
host="$PWD/stubs/WordHost/bin/Debug/net48/WordHost.exe"
doc="$(realpath "$1")"; shift
source scripts/machine.sh
if [ -n "${DISPLAY:-}" ]; then
  exec mono "$host" "$doc" "$@"
else
  exec xvfb-run -a mono "$host" "$doc" "$@"
fi
