#!/usr/bin/env bash
# Builds the page, starts it with start.sh, runs the tests against it, then stops the servers.
cd "$(dirname "$0")"
./start.sh & pid=$!
for i in $(seq 120); do
    kill -0 $pid 2>/dev/null || break
    curl -sf -o /dev/null http://127.0.0.1:8080/TargetSale.aspx && break
    sleep 1
done
dotnet test tests; rc=$?
kill $pid; wait $pid
exit $rc
