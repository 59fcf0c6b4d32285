#!/usr/bin/env bash
# Builds and starts the site (scripts/start.sh), then runs the tests against it.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
"$root/scripts/start.sh"
dotnet test "$root/tests/App.Tests.vbproj" -nologo
