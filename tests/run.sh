#!/usr/bin/env bash
# Builds SelsaNix, its tests and the stand-in for yardserver.example, then runs the tests under Xvfb
# with a window manager (openbox), a fresh Mono registry (HOME) and fresh data folders (-FP-): first
# offline (-O), then online against the stand-in, with yardserver.example pointed at this machine
# in /etc/hosts. Extra arguments go to xunit's console runner.
set -u
cd "$(dirname "$0")/.."
dotnet build tests/SelsaNix.Tests -nologo -v q || exit 1
dotnet build stubs/YardServer -nologo -v q || exit 1
work=$(mktemp -d)
run() {
  HOME="$work" MONO_IOMAP=all xvfb-run -a -s "-screen 0 1600x1000x24" \
    sh -c 'openbox & exec mono tests/SelsaNix.Tests/bin/Debug/net48/SelsaNix.Tests.exe "$@"' tests "$@"
}
status=0
run -O "-FP-$work/offline" -notrait Mode=Online "$@" || status=1

getent hosts yardserver.example | grep -q '^127\.0\.0\.1' || echo "127.0.0.1 yardserver.example" >> /etc/hosts || exit 1
mono stubs/YardServer/bin/Debug/net48/YardServer.exe &
server=$!
trap 'kill $server' EXIT
for wait in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null && (exec 3<>/dev/tcp/127.0.0.1/7110) 2>/dev/null && break
  sleep 0.2
done
run "-FP-$work/online" -trait Mode=Online "$@" || status=1
exit $status
