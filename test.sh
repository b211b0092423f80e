#!/usr/bin/env bash
# The one test command: builds every part and runs every test under Mono.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build SqlDoc.sln -nologo -v q
runner="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
mono "$runner" tests/SqlDoc.Tests/bin/Debug/net48/SqlDoc.Tests.dll -noshadow
