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
(cd "$ROOT/tests/bin" && MONO_IOMAP=all RUN_DIR="$RUN_DIR" mono "$runner" Tests.dll -noshadow -parallel none) | tee "$RUN_DIR/xunit.txt"
summary=$(grep -E "Total: [0-9]+" "$RUN_DIR/xunit.txt" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary"); failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
[ -n "$total" ] || { echo "0 passed, 1 failed"; exit 1; }
echo "$((total - failed)) passed, $((failed + errors)) failed"
[ "$failed" = 0 ] && [ "$errors" = 0 ]
