#!/usr/bin/env bash
# Builds everything, serves both applications with start.sh, runs the tests against them and stops the
# servers again.
set -uo pipefail
root=$(cd "$(dirname "$0")" && pwd)
dotnet build "$root/tests" -nologo -v quiet || exit 1
"$root/start.sh" &
server=$!
trap 'kill $server 2>/dev/null; wait $server 2>/dev/null' EXIT
for attempt in $(seq 1 120); do
  curl -sf -o /dev/null http://127.0.0.1/ConnectWebService/ConnectService.asmx && curl -sf -o /dev/null http://127.0.0.1/MessageBox.aspx && break
  sleep 1
done
dotnet test "$root/tests" -nologo --no-build
