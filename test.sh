#!/usr/bin/env bash
# Builds the program and its tests, runs them under a private Xvfb display and ends with "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  fd=$(mktemp)
  Xvfb -displayfd 3 -screen 0 1280x1024x24 -nolisten tcp 3>"$fd" >/dev/null 2>&1 &
  xvfb=$!
  trap 'kill $xvfb 2>/dev/null' EXIT
  for _ in $(seq 50); do [ -s "$fd" ] && break; sleep 0.1; done
  export DISPLAY=":$(head -n1 "$fd")"
fi
rm -rf tests/App.Tests/TestResults
dotnet test tests/App.Tests/App.Tests.vbproj --logger "trx;LogFileName=results.trx" 2>&1 | grep -v "warning BC" | tail -n 40
rc=${PIPESTATUS[0]}
trx=tests/App.Tests/TestResults/results.trx
passed=0; failed=0
if [ -f "$trx" ]; then
  counters=$(grep -o '<Counters [^>]*>' "$trx")
  passed=$(echo "$counters" | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*')
  failed=$(echo "$counters" | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*')
fi
# A non-zero exit with no failed test means the test host crashed: count it as a failure.
if [ "$rc" -ne 0 ] && [ "${failed:-0}" -eq 0 ]; then failed=1; fi
echo "${passed:-0} passed, ${failed:-0} failed"
[ "$rc" -eq 0 ] && [ "${failed:-0}" -eq 0 ]
