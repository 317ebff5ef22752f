#!/usr/bin/env bash
# Starts the program under Xvfb (when no display is set) together with the SQL Server stand-in
# (stubs/SqlServer) on 127.0.0.1,14330, where src/App.config points; the ERP API stand-in
# (stubs/InsERT) is loaded by the program itself.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build ImportPozycjiTowarowMELRATRA.slnx -nologo -v q
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x1024x24 & XVFB=$!
  export DISPLAY=:99
fi
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 stubs/SqlServer/MELRATRA.db & SERWER=$!
trap 'kill $SERWER ${XVFB:-} 2>/dev/null' EXIT
until (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; do sleep 0.2; done
MONO_IOMAP=all mono src/bin/Debug/net48/ImportPozycjiTowarowMELRATRA.exe
