#!/usr/bin/env bash
# Builds and starts the example: bash example/run.sh PostgreSQL|MySQL ODBC-STRING NPGSQL-STRING DATABASE
set -eu
cd "$(dirname "$0")"
dotnet build -v q -nologo RepositorySyncExample.vbproj >/dev/null
export MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:${REPO_EVENTLOG_DIR:-/tmp/reposync-eventlog}"
exec mono bin/Debug/net48/RepositorySyncExample.exe "$@"
