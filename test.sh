#!/usr/bin/env bash
# Installs what the tests need, starts PostgreSQL and the stand-ins, builds everything and runs every
# test project; fails when a test fails.
set -euo pipefail
cd "$(dirname "$0")"
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

bash stubs/install.sh fonts-ipafont-gothic
source stubs/start.sh facturas_test 001_part/tests/datos.sql
trap 'kill $STANDIN_PID 2>/dev/null || true' EXIT

dotnet test 001_part/tests/Tests.vbproj
dotnet build 002_SilverlightPrinter/example/Example.csproj -v q -nologo
dotnet test 002_SilverlightPrinter/tests/Tests.csproj
