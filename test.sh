#!/usr/bin/env bash
# Does the start's work (start.sh), then runs the tests against the running site.
set -euo pipefail
cd "$(dirname "$0")"
bash start.sh
dotnet test tests/Tests.vbproj -nologo
