#!/usr/bin/env bash
# Builds the program if needed and starts it: ./start.sh [MAIN.xlsx [OLDER.xlsx]]
# On a display it uses that one (DISPLAY); without one it runs under Xvfb.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
dotnet build "$here/003_SpreadsheetAuditorApplication/src/SpreadsheetAuditorApplication.vbproj" -nologo -v q -clp:ErrorsOnly
exe="$here/003_SpreadsheetAuditorApplication/src/bin/Debug/net48/SpreadsheetAuditorApplication.exe"
export MONO_IOMAP=all
if [ -n "${DISPLAY:-}" ]; then
  exec mono "$exe" "$@"
else
  exec xvfb-run -a -s "-screen 0 1280x1024x24" mono "$exe" "$@"
fi
