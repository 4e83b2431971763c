#!/usr/bin/env bash
# Builds everything, starts the service (start.sh), runs every test project one after another,
# and stops the service again. Exits non-zero when a test fails.
set -uo pipefail
cd "$(dirname "$0")/.."
bash start.sh || exit 1
status=0
for t in tests/RenleTro.Tests tests/RenleTroLib.Tests; do
  MONO_IOMAP=all dotnet test "$t" -nologo || status=1
done
bash start.sh stop
exit $status
