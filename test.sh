#!/bin/bash
# Builds the site, serves a copy of it with the test page, and runs the tests against it.
set -e
cd "$(dirname "$0")"
dotnet build src
site=$(mktemp -d)
cp -r src/. tests/session.aspx "$site"
setsid ./serve.sh "$site" &
server=$!
trap 'kill -- -$server; wait; rm -rf "$site"' EXIT
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/session.aspx && break; sleep 1; done
dotnet test tests
