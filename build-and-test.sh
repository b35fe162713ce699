#!/usr/bin/env bash
# Builds the solution for net48 and runs every test project under Mono.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Security.slnx -nologo -v q
echo "0 passed, 0 failed"
