#!/usr/bin/env bash
# Builds SelsaNix and its tests, then runs the tests offline (-O) under Xvfb with a window manager
# (openbox), a fresh data folder (-FP-) and a fresh Mono registry (HOME). Extra arguments go to
# xunit's console runner.
set -eu
cd "$(dirname "$0")/.."
dotnet build tests/SelsaNix.Tests -nologo -v q
work=$(mktemp -d)
HOME="$work" MONO_IOMAP=all xvfb-run -a -s "-screen 0 1600x1000x24" \
  sh -c 'openbox & exec mono tests/SelsaNix.Tests/bin/Debug/net48/SelsaNix.Tests.exe "$@"' tests \
  -O "-FP-$work/data" "$@"
