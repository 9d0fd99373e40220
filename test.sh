#!/usr/bin/env bash
# Builds the site and the tests, starts what the tests need (./start.sh in the background), runs the
# xunit tests under mono, stops everything and prints 'N passed, N failed'.
set -uo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
export PORT=${PORT:-8081} FCGI_PORT=${FCGI_PORT:-9011} RUN_DIR=${RUN_DIR:-$ROOT/run/test}
dotnet build "$ROOT/tests/Tests.vbproj" -nologo -v:q || exit 1
rm -rf "$RUN_DIR"; mkdir -p "$ROOT/run"
"$ROOT/start.sh" > "$ROOT/run/test.log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null; wait $server 2>/dev/null' EXIT
for i in $(seq 1 120); do
  curl -s -o /dev/null "http://127.0.0.1:$PORT/login.aspx" && break
  kill -0 $server 2>/dev/null || { cat "$ROOT/run/test.log"; exit 1; }
  sleep 1
done
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
out="$RUN_DIR/xunit.txt"
(cd "$ROOT/tests/bin" && MONO_IOMAP=all RUN_DIR="$RUN_DIR" exec mono "$runner" Tests.dll -noshadow -parallel none -teamcity) > "$out" 2>&1 &
xunit=$!
# Mono can leave the runner spinning while it unloads the tests' app domain after the last test;
# every result is out by then, so the runner gets a short while to exit and is ended after that.
done_line="testSuiteFinished.*name='[^']*Tests.dll'"
for i in $(seq 1 900); do
  kill -0 $xunit 2>/dev/null || break
  if grep -q "$done_line" "$out"; then
    for j in $(seq 1 20); do kill -0 $xunit 2>/dev/null && sleep 1; done
    break
  fi
  sleep 1
done
kill -9 $xunit 2>/dev/null; wait $xunit 2>/dev/null
grep -v -E "^##teamcity\[test(Started|Finished|SuiteStarted|SuiteFinished) " "$out"
finished=$(grep -c "^##teamcity\[testFinished " "$out"); failed=$(grep -c "^##teamcity\[testFailed " "$out")
if [ "$finished" = 0 ] || ! grep -q "$done_line" "$out"; then echo "0 passed, 1 failed"; exit 1; fi
echo "$((finished - failed)) passed, $failed failed"
[ "$failed" = 0 ]
