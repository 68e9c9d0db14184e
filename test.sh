#!/usr/bin/env bash
# Installs what is missing, builds BackEnd.sln and runs every test; ends with "N passed, N failed".
cd "$(dirname "$0")"
need=""
for p in mono-complete libgdiplus xvfb xauth libsqlite3-0 gcc libc6-dev; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need || exit 1
fi
export MONO_IOMAP=all
# A registry store of the run's own: what the tests run in their own process leaves the machine's store alone
export MONO_REGISTRY_PATH=$(mktemp -d)
trap 'rm -rf "$MONO_REGISTRY_PATH"' EXIT
dotnet build BackEnd.sln -clp:ErrorsOnly || exit 1
# One X server for the run, which does not reset when its last client leaves: a window opened during a reset fails
xvfb-run -a -s "-noreset -screen 0 1280x1024x24" dotnet test BackEnd.sln --no-build 2>&1 | tee /tmp/backend-test.log
awk '/(Passed|Failed)! +- +Failed:/ { gsub(",", ""); f += $4; p += $6 }
  END { printf "%d passed, %d failed\n", p, f; exit (f > 0 || p == 0) }' /tmp/backend-test.log
