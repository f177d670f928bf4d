#!/usr/bin/env bash
# Builds every part and runs every test project (net48, under Mono). The last line it prints is
# "N passed, N failed".
set -u
cd "$(dirname "$0")"
source stubs/start.sh
ensure_packages
if ! build_all; then echo "0 passed, 1 failed"; exit 1; fi
build_shim
install_regsvr32
start_display
trap stop_all EXIT
export MONO_IOMAP=all
passed=0 failed=0
for project in */tests/*.*proj; do
  out=$(timeout 1500 dotnet test "$project" --no-build 2>&1)
  echo "$out"
  counts=$(grep -oE 'Failed: +[0-9]+, Passed: +[0-9]+' <<<"$out" | tail -1)
  if [ -z "$counts" ]; then failed=$((failed + 1)); continue; fi
  failed=$((failed + $(grep -oE 'Failed: +[0-9]+' <<<"$counts" | grep -oE '[0-9]+')))
  passed=$((passed + $(grep -oE 'Passed: +[0-9]+' <<<"$counts" | grep -oE '[0-9]+')))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
