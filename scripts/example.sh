#!/usr/bin/env bash
# Builds the example program and runs it under Xvfb; its window closes by itself.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/setup.sh
dotnet build example/example.vbproj -nologo -v quiet -clp:ErrorsOnly
xvfb-run -a mono example/bin/Debug/net48/example.exe
