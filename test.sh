#!/usr/bin/env bash
# Builds and starts the site on a fresh database, runs the tests against it, stops it, and prints
# "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
./start.sh --fresh || { tail -50 /tmp/ifm/logs/*.log 2>/dev/null; exit 1; }
rm -rf /tmp/ifm/testresults
dotnet test tests/iFileManager.Tests.vbproj --logger "trx;LogFileName=results.trx" --results-directory /tmp/ifm/testresults
code=$?
counters=$(grep -o '<Counters [^>]*>' /tmp/ifm/testresults/results.trx 2>/dev/null)
passed=$(echo "$counters" | sed -n 's/.* passed="\([0-9]*\)".*/\1/p')
failed=$(echo "$counters" | sed -n 's/.* failed="\([0-9]*\)".*/\1/p')
./start.sh --stop
echo "${passed:-0} passed, ${failed:-0} failed"
[ "$code" -eq 0 ] && [ "${passed:-0}" -gt 0 ]
