#!/usr/bin/env bash
# Builds the blog engine; "./run.sh test" also runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build web/App.vbproj -nologo -v q
if [ "${1:-}" = test ]; then
  dotnet test tests -nologo
fi
