#!/usr/bin/env bash
# Installs what a new Debian machine lacks to build, start and test the site; safe to run again.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
need=()
for p in mono-complete mono-fastcgi-server4 nginx-light postgresql curl; do
  dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
if [ ${#need[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${need[@]}"
fi
dotnet restore "$ROOT/tests/Tests.vbproj"
dotnet restore "$ROOT/stubs/SqlServer/SqlServer.vbproj"
