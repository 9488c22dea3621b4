#!/usr/bin/env bash
# Stand-in for Active Directory's domain controller: starts Debian's slapd (OpenLDAP) on
# ldap://127.0.0.1:<port> with its own config and database in <folder> (not the system's slapd
# instance), the small AD schema (ad.schema) and, on a new folder, the sample directory
# (sample.ldif, or the LDIF given) added through the server so that the memberof overlay fills
# memberOf. slapd runs as a daemon: its process id is in <folder>/slapd.pid.
# Usage: stubs/directory.sh <folder> <port> [ldif]
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)/Directory
folder=$1 port=$2 ldif=${3:-$here/sample.ldif}
new=0; [ -d "$folder/db" ] || new=1
mkdir -p "$folder/db"
cat > "$folder/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
include $here/ad.schema
pidfile $folder/slapd.pid
modulepath /usr/lib/ldap
moduleload back_mdb
moduleload memberof
access to dn.base="" by * read
access to attrs=userPassword by self write by dn.exact="CN=pwadmin,OU=Users,DC=sample,DC=local" write by anonymous auth by * none
access to * by * read
database mdb
suffix "DC=sample,DC=local"
rootdn "cn=admin,dc=sample,dc=local"
rootpw admin
directory $folder/db
overlay memberof
memberof-group-oc group
memberof-member-ad member
memberof-memberof-ad memberOf
CONF
/usr/sbin/slapd -f "$folder/slapd.conf" -h "ldap://127.0.0.1:$port/"
for i in $(seq 50); do ldapsearch -x -H "ldap://127.0.0.1:$port" -s base -b "" >/dev/null 2>&1 && break; sleep 0.1; done
[ $new = 0 ] || ldapadd -x -H "ldap://127.0.0.1:$port" -D "cn=admin,dc=sample,dc=local" -w admin -f "$ldif" >/dev/null
