#!/usr/bin/env bash
# Starts the add-in in the start program (stubs/ExcelHost): ./start.sh [workbook.xlsx ...]
# Builds first when the exe is missing or a source is newer; runs under mono, under xvfb-run when no DISPLAY is set.
set -e
here="$(cd "$(dirname "$0")" && pwd)"
exe="$here/stubs/ExcelHost/bin/Debug/net48/ExcelHost.exe"
if [ ! -f "$exe" ] || [ -n "$(find "$here/stubs" "$here/001_BriviVia" "$here/002_BelneLia" -path '*/obj' -prune -o -path '*/bin' -prune -o -type f -newer "$exe" -print | head -1)" ]; then
  dotnet build "$here/stubs/ExcelHost/ExcelHost.vbproj" -nologo -v q -clp:ErrorsOnly
fi
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then
  exec xvfb-run -a -s "-screen 0 1400x900x24" mono "$exe" "$@"
fi
exec mono "$exe" "$@"
