#!/usr/bin/env bash
# Starts the stack on a fresh database, runs the tests against it, then stops the stack.
cd "$(dirname "$0")"
rm -f data/CSS.db
./start.sh &
started=$!
until curl -sf -o /dev/null -m 120 http://127.0.0.1:8080/CSSWebEcom.asmx; do
    kill -0 $started 2>/dev/null || { echo "The stack did not start"; exit 1; }
    sleep 1
done
dotnet test tests
status=$?
kill $started
wait $started
exit $status
