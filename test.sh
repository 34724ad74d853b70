#!/usr/bin/env bash
# Builds, starts the site on a free loopback port, runs the tests against it over HTTP, stops the site,
# and ends by printing "N passed, N failed".
set -u
root=$(cd "$(dirname "$0")" && pwd)
dotnet build "$root/tests/SelfDestruct.Tests.vbproj" -nologo -v q || exit 1

port=18080
while (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do port=$((port + 2)); done
mkdir -p "$root/.run"
bash "$root/start.sh" "$port" > "$root/.run/test-site.log" 2>&1 &
site=$!
trap 'kill $site 2>/dev/null; wait $site' EXIT
for _ in $(seq 120); do
    curl -s -o /dev/null "http://127.0.0.1:$port/Content/Site.css" && break
    sleep 1
done

SITE_URL=http://127.0.0.1:$port SITE_FOLDER=$root/src dotnet test "$root/tests/SelfDestruct.Tests.vbproj" --no-build -nologo | tee "$root/.run/test.log"
summary=$(grep -E '(Passed|Failed)! +- ' "$root/.run/test.log")
passed=$(sed -E 's/.*Passed: +([0-9]+).*/\1/' <<< "$summary")
failed=$(sed -E 's/.*Failed: +([0-9]+).*/\1/' <<< "$summary")
echo "${passed:-0} passed, ${failed:-1} failed"
[ -n "$summary" ] && [ "$failed" = 0 ]
