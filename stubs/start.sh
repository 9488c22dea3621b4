#!/usr/bin/env bash
# Starts the service as its users run it: builds it, lays out a site folder (lower-case path,
# since the service lower-cases its own), puts the build in <site>/bin and web.config in <site>,
# loads the sample data into a new database, starts the mail (127.0.0.1:2525, messages in
# <site>/mail) and syslog (127.0.0.1:5514, lines in <site>/syslog.log) stand-ins and the directory
# (ldap://127.0.0.1:3389, in <site>/directory, stubs/directory.sh), and runs
# Passwordstate.exe under mono-service in the foreground until Ctrl+C or SIGTERM.
# Usage: stubs/start.sh [site] (default /tmp/passwordstate). The event log goes to <site>/eventlog.
# stubs/start.sh <site> passive [primary-site]: the site is a passive High Availability node
# (PassiveNode=true, an empty App_Data/HighAvailability.db), and the primary site's API stand-in
# runs on 127.0.0.1:8090 storing into the primary site's database (default /tmp/passwordstate).
# stubs/start.sh <site> mobile: the site is a mobile client install (its web.config names ~/Account/Login).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
site=${1:-/tmp/passwordstate}
mkdir -p "$site/bin" "$site/App_Data" "$site/eventlog" "$site/mail" "$site/upload" "$site/images/lookupimages" "$site/images/logos" "$site/mobile/images/lookupimages"
build() { dotnet build "$1" -c Release -o "$2" -nologo -v q -clp:ErrorsOnly >/dev/null; }
build "$here/../src/PasswordstateService.vbproj" "$site/bin"
sed "s|@SITE@|$site|g" "$here/site/web.config" > "$site/web.config"
case ${2:-} in
  passive) sed -i 's|"PassiveNode" value="false"|"PassiveNode" value="true"|' "$site/web.config" ;;
  mobile) sed -i 's|</configuration>|<system.web><authentication mode="Forms"><forms loginUrl="~/Account/Login" /></authentication></system.web></configuration>|' "$site/web.config" ;;
esac
export MONO_IOMAP=all MONO_THREADS_PER_CPU=50 LANG=en_US.ISO-8859-1 LC_ALL=en_US.ISO-8859-1 MONO_EVENTLOG_TYPE=local:$site/eventlog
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
if [ "${2:-}" = passive ]; then
  [ -f "$site/App_Data/HighAvailability.db" ] || sqlite3 "$site/App_Data/HighAvailability.db" < "$site/bin/HighAvailability.sql"
  primary=${3:-/tmp/passwordstate}
  mkdir -p "$primary/App_Data"
  build "$here/PrimarySite/PrimarySite.vbproj" "$site/primarysite"
  mono "$site/primarysite/PrimarySite.exe" 8090 "Data Source=$primary/App_Data/passwordstate.db" &
fi
cd "$site/bin"
mono-service --no-daemon -l:"$site/service.lock" Passwordstate.exe &
trap 'kill $(jobs -p) $(cat "$site/directory/slapd.pid") 2>/dev/null' EXIT INT TERM
wait -n
