#!/usr/bin/env bash
# Builds the library and runs its tests under Mono against the services of .ci/services.sh.
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
export MONO_EVENTLOG_TYPE="local:${REPO_EVENTLOG_DIR:-/tmp/reposync-eventlog}"
out=$(mktemp)
dotnet test tests/RepositorySyncLib.Tests.vbproj "$@" 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
line=$(grep -E 'Failed:[[:space:]]+[0-9]+, Passed:[[:space:]]+[0-9]+' "$out" | tail -1)
if [ -n "$line" ]; then
  failed=$(sed -E 's/.*Failed:[[:space:]]+([0-9]+).*/\1/' <<<"$line")
  passed=$(sed -E 's/.*Passed:[[:space:]]+([0-9]+).*/\1/' <<<"$line")
  echo "$passed passed, $failed failed"
fi
rm -f "$out"
exit "$rc"
