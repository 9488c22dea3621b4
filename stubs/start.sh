#!/usr/bin/env bash
# Starts the service as its users run it: builds it, lays out a site folder (lower-case path,
# since the service lower-cases its own), puts the build in <site>/bin and web.config in <site>,
# and runs Passwordstate.exe under mono-service in the foreground. Usage: stubs/start.sh [site]
# (default /tmp/passwordstate). The event log goes to <site>/eventlog.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
site=${1:-/tmp/passwordstate}
mkdir -p "$site/bin" "$site/App_Data" "$site/eventlog"
dotnet build "$here/../src/PasswordstateService.vbproj" -c Release -o "$site/bin" -nologo -v q -clp:ErrorsOnly
sed "s|@SITE@|$site|g" "$here/site/web.config" > "$site/web.config"
export MONO_IOMAP=all LANG=en_US.ISO-8859-1 LC_ALL=en_US.ISO-8859-1 MONO_EVENTLOG_TYPE=local:$site/eventlog
cd "$site/bin"
exec mono-service --no-daemon -l:"$site/service.lock" Passwordstate.exe
