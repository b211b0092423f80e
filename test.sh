#!/usr/bin/env bash
# The one test command: builds every part, starts the stand-in SQL Server, runs every test under
# Mono (windows under Xvfb), and stops the stand-in.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build SqlDoc.sln -nologo -v q

log=$(mktemp)
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll > "$log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null || true; rm -f "$log"' EXIT
for _ in $(seq 1 120); do
  grep -q "listening on" "$log" && break
  kill -0 $server 2>/dev/null || { cat "$log"; exit 1; }
  sleep 0.5
done

runner="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xvfb-run -a mono "$runner" tests/SqlDoc.Tests/bin/Debug/net48/SqlDoc.Tests.dll -noshadow
mono "$runner" tests/DocumenterHtml.Tests/bin/Debug/net48/DocumenterHtml.Tests.dll -noshadow
