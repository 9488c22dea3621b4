#!/usr/bin/env bash
# Starts the service as its users run it: builds it, lays out a site folder (lower-case path,
# since the service lower-cases its own), puts the build in <site>/bin and web.config in <site>,
# loads the sample data into a new database, starts the mail (127.0.0.1:2525, messages in
# <site>/mail) and syslog (127.0.0.1:5514, lines in <site>/syslog.log) stand-ins and the directory
# (ldap://127.0.0.1:3389, in <site>/directory, stubs/directory.sh), and runs
# Passwordstate.exe under mono-service in the foreground until Ctrl+C or SIGTERM.
# Usage: stubs/start.sh [site] (default /tmp/passwordstate). The event log goes to <site>/eventlog.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
site=${1:-/tmp/passwordstate}
mkdir -p "$site/bin" "$site/App_Data" "$site/eventlog" "$site/mail"
build() { dotnet build "$1" -c Release -o "$2" -nologo -v q -clp:ErrorsOnly >/dev/null; }
build "$here/../src/PasswordstateService.vbproj" "$site/bin"
sed "s|@SITE@|$site|g" "$here/site/web.config" > "$site/web.config"
export MONO_IOMAP=all LANG=en_US.ISO-8859-1 LC_ALL=en_US.ISO-8859-1 MONO_EVENTLOG_TYPE=local:$site/eventlog
if [ ! -f "$site/App_Data/passwordstate.db" ]; then
  build "$here/SampleData/SampleData.vbproj" "$site/sampledata"
  cp "$site/bin/Schema.sql" "$site/bin/System.Data.SQLite.dll.config" "$site/sampledata/"
  mono "$site/sampledata/SampleData.exe" "Data Source=$site/App_Data/passwordstate.db" "$here/sample-data.sql"
fi
build "$here/Receivers/Receivers.vbproj" "$site/receivers"
bash "$here/directory.sh" "$site/directory" 3389
trap 'kill $(cat "$site/directory/slapd.pid")' EXIT
dotnet "$site/receivers/Receivers.dll" smtp 2525 "$site/mail" &
dotnet "$site/receivers/Receivers.dll" syslog 5514 "$site/syslog.log" &
cd "$site/bin"
mono-service --no-daemon -l:"$site/service.lock" Passwordstate.exe &
trap 'kill $(jobs -p) $(cat "$site/directory/slapd.pid") 2>/dev/null' EXIT INT TERM
wait -n
