#!/usr/bin/env bash
# Builds the service and its tests and runs them under Mono, with the environment the service runs
# with (README): Windows-1252 as Encoding.Default, backslash paths, event log to a folder.
set -euo pipefail
cd "$(dirname "$0")"
export LANG=en_US.ISO-8859-1 LC_ALL=en_US.ISO-8859-1 MONO_IOMAP=all MONO_THREADS_PER_CPU=50
export MONO_EVENTLOG_TYPE=local:${TMPDIR:-/tmp}/passwordstate-test-eventlog
dotnet test PasswordstateService.Tests.vbproj -nologo -clp:ErrorsOnly
