#!/usr/bin/env bash
# Builds and starts the program with its stand-ins: the update server (Debian's pyftpdlib on
# port 21, serving stubs/ftp) and the simulated tester in ./tester (or TESTER_DIR).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/MTPROPLUS.vbproj -nologo -v quiet
if ! (exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null; then
  /usr/bin/python3 -m pyftpdlib -p 21 -d stubs/ftp >/dev/null 2>&1 &
  ftp=$!
  trap 'kill $ftp' EXIT
fi
export TESTER_DIR="${TESTER_DIR:-$PWD/tester}"
cd src/bin/Debug/net48
if [ -n "${DISPLAY:-}" ]; then mono MTPROPLUS.exe; else xvfb-run -a mono MTPROPLUS.exe; fi
