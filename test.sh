#!/usr/bin/env bash
# Installs what the tests need, starts PostgreSQL and the stand-ins, builds everything and runs every
# test project; fails when a test fails.
set -euo pipefail
cd "$(dirname "$0")"
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

need=()
for pkg in mono-devel libmono-system-web4.0-cil libmono-system-data4.0-cil; do
  dpkg -s "$pkg" >/dev/null 2>&1 || need+=("$pkg")
done
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}"
fi

source stubs/start.sh facturas_test 001_part/tests/datos.sql
trap 'kill $STANDIN_PID 2>/dev/null || true' EXIT

dotnet test 001_part/tests/Tests.vbproj
