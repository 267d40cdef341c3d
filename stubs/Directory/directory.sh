#!/usr/bin/env bash
# Stands in for the company's directory (Active Directory) that the server's directory sign-in asks (026
# LSDb_Part3.ValidateActiveDirectory): Debian's slapd on 127.0.0.1 with its own data folder, the base DN
# dc=belredor,dc=test, the unit ou=Staff and the users of users.ldif (with Active Directory's sAMAccountName
# and department). Usage: bash stubs/Directory/directory.sh [folder=/tmp/belredor-directory] [port=3890]
# It starts slapd in the background (its pid in <folder>/slapd.pid), loads the users once and returns.
set -e
dir=${1:-/tmp/belredor-directory}; port=${2:-3890}; here=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$dir/data"
cat > "$dir/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
# Two attributes of Active Directory's user (its OIDs), searchable: the sign-in name and the department.
attributetype ( 1.2.840.113556.1.4.221 NAME 'sAMAccountName' EQUALITY caseIgnoreMatch SYNTAX 1.3.6.1.4.1.1466.115.121.1.15 SINGLE-VALUE )
attributetype ( 1.2.840.113556.1.2.141 NAME 'department' EQUALITY caseIgnoreMatch SYNTAX 1.3.6.1.4.1.1466.115.121.1.15 SINGLE-VALUE )
modulepath /usr/lib/ldap
moduleload back_mdb
pidfile $dir/slapd.pid
# Idle connections are closed by the directory (the server's LDAP client leaves them open).
idletimeout 5
database mdb
suffix "dc=belredor,dc=test"
rootdn "cn=admin,dc=belredor,dc=test"
rootpw secret
directory $dir/data
CONF
/usr/sbin/slapd -f "$dir/slapd.conf" -h "ldap://127.0.0.1:$port/"
for i in $(seq 50); do ldapsearch -x -H "ldap://127.0.0.1:$port" -s base -b "" >/dev/null 2>&1 && break; sleep 0.2; done
ldapsearch -x -H "ldap://127.0.0.1:$port" -b "ou=Staff,dc=belredor,dc=test" -s base >/dev/null 2>&1 ||
  ldapadd -x -H "ldap://127.0.0.1:$port" -D "cn=admin,dc=belredor,dc=test" -w secret -f "$here/users.ldif" >/dev/null
echo "directory: ldap://127.0.0.1:$port/ dc=belredor,dc=test (slapd pid $(cat "$dir/slapd.pid"))"
