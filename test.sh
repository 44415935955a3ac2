#!/bin/bash
# Builds SolviRex, starts it (start.sh) on a fresh database file and runs the tests against it;
# stops what it started.
set -e
root=$(cd "$(dirname "$0")" && pwd)
work=$(mktemp -d)
SOLVIREX_DB=$work/test.db "$root/start.sh" > "$work/start.log" 2>&1 &
start=$!
trap 'kill $start 2>/dev/null; wait $start; rm -rf "$work"' EXIT
until grep -q "http://127.0.0.1:8080/" "$work/start.log"; do
    kill -0 $start 2>/dev/null || { cat "$work/start.log"; exit 1; }
    sleep 1
done
MONO_IOMAP=all dotnet test "$root/tests" --nologo
