#!/usr/bin/env bash
# Builds the solution, then runs each test project under tests/ on Mono, one process each (call it
# under xvfb-run -a).
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build WeldaRio.sln -nologo -v q
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
(
  status=0
  for dir in tests/*/; do
    name=$(basename "$dir")
    mono "$runner" "$dir/bin/Debug/net48/$name.dll" -noappdomain || status=1
  done
  exit $status
) | awk '{print}
  /Total: /{for(i=1;i<=NF;i++){if($i=="Total:")t+=$(i+1); if($i=="Failed:"||$i=="Errors:")f+=$(i+1)}}
  END{printf "tests: %d passed, %d failed\n", t-f, f}'
