#!/usr/bin/env bash
# Runs the example: builds it and the SQL Server stand-in, starts the stand-in with the schema on
# the port of the example's App.config, runs the example under Mono, then stops the stand-in.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build ejemplo/Ejemplo.vbproj -nologo -v q >/dev/null
dotnet build stubs/SqlStandIn/SqlStandIn.csproj -nologo -v q >/dev/null
coproc SERVIDOR { exec dotnet stubs/SqlStandIn/bin/Debug/net10.0/SqlStandIn.dll 14310 db/schema.sql --stdin; }
trap 'kill "$SERVIDOR_PID" 2>/dev/null || true' EXIT
read -r listo <&"${SERVIDOR[0]}"
mono ejemplo/bin/Debug/net48/Ejemplo.exe
