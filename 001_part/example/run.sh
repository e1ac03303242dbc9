#!/usr/bin/env bash
# Starts PostgreSQL and the stand-ins with the database and the sample data, and runs the example.
set -euo pipefail
cd "$(dirname "$0")/../.."
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
source stubs/start.sh facturas_ejemplo 001_part/example/datos.sql
trap 'kill $STANDIN_PID 2>/dev/null || true' EXIT
dotnet build 001_part/example/Example.vbproj -v q -nologo
mono 001_part/example/bin/Debug/net48/Example.exe facturas_ejemplo 127.0.0.1 "$@"
