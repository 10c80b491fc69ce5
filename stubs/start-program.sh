#!/usr/bin/env bash
# Starts the program with the stand-ins of stubs/: builds everything, starts the web-service stand-in on
# 127.0.0.1:$PORT, points the program's WebServiceDomain setting (Treez2QBD.exe.config) at it, and runs the program
# under X (the display there is, or xvfb-run). QBXMLRP2_OPEN_FILE names the company file "QuickBooks has open".
# Arguments are passed to the program (HIDE, ALLENTITY, TESTAPI, TREEZ3SANDBOX, INSTALLING).
set -euo pipefail
cd "$(dirname "$0")/.."
PORT=${PORT:-18765}
dotnet build Treez2QBD.sln -nologo -v q
out=Treez2QBD/bin/Debug/net48
ws=stubs/WebService/bin/Debug/net48
mono "$ws/WebService.exe" "$PORT" "$ws/Data" &
trap 'kill $! 2>/dev/null' EXIT
sed -i "s#<value>http[^<]*</value>#<value>http://127.0.0.1:$PORT</value>#" "$out/Treez2QBD.exe.config"
export MONO_IOMAP=all
export QBXMLRP2_OPEN_FILE=${QBXMLRP2_OPEN_FILE:-$PWD/$out/Sample/SampleCompany.QBW}
if [ -n "${DISPLAY:-}" ]; then
  mono "$out/Treez2QBD.exe" "$@"
else
  xvfb-run -a -s "-screen 0 1280x1024x24" mono "$out/Treez2QBD.exe" "$@"
fi
