#!/usr/bin/env bash
# Builds every project that exists and runs every test assembly with the xunit console under Mono + Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

# Built in this order when the project file exists (a test project also builds what it references).
PROJECTS=(
  stubs/Excel/Excel.vbproj
  stubs/ExcelDna/ExcelDna.Integration.csproj
  stubs/ExcelDna.IntelliSense/ExcelDna.IntelliSense.csproj
  001_BriviVia/src/BriviVia.csproj
  stubs/Vsto/Vsto.vbproj
  002_BelneLia/src/BelneLia.vbproj
  stubs/ExcelHost/ExcelHost.vbproj
)
# Test projects: built, then their assemblies run.
TESTS=(
  tests/BriviVia.Tests/BriviVia.Tests.csproj
  tests/BelneLia.Tests/BelneLia.Tests.vbproj
)

assemblies=()
for p in "${PROJECTS[@]}" "${TESTS[@]}"; do
  [ -f "$p" ] || continue
  echo "== build $p"
  dotnet build "$p" -nologo -v q -clp:ErrorsOnly
done
for p in "${TESTS[@]}"; do
  [ -f "$p" ] || continue
  assemblies+=("$(dirname "$p")/bin/Debug/net48/$(basename "${p%.*}").dll")
done

runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xvfb-run -a mono "$runner" "${assemblies[@]}"
