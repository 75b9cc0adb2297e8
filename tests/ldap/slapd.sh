#!/bin/bash
# A throwaway OpenLDAP server for the LDAP login tests: suffix dc=micas,dc=test, rootdn cn=admin,dc=micas,dc=test
# (password "secret"), loaded with users.ldif, listening on ldap://127.0.0.1:389/ in the current network
# namespace. Needs root and the slapd and ldap-utils packages.
#   bash tests/ldap/slapd.sh start DIR   (re)makes DIR/slapd.conf and DIR/db, loads users.ldif, starts slapd
#                                       (pid file DIR/slapd.pid) and waits until it answers
#   bash tests/ldap/slapd.sh stop DIR    stops it
set -e
[ $# -eq 2 ] || { echo "usage: $0 start|stop DIR" >&2; exit 2; }
mkdir -p "$2"; DIR=$(cd "$2" && pwd)
case "$1" in
start)
    rm -rf "$DIR/db"; mkdir -p "$DIR/db"
    cat > "$DIR/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
pidfile $DIR/slapd.pid
modulepath /usr/lib/ldap
moduleload back_mdb
database mdb
suffix "dc=micas,dc=test"
rootdn "cn=admin,dc=micas,dc=test"
rootpw "secret"
directory $DIR/db
access to attrs=userPassword by anonymous auth by * none
access to * by users read by * auth
CONF
    slapadd -q -f "$DIR/slapd.conf" -l "$(dirname "$0")/users.ldif"
    slapd -h ldap://127.0.0.1:389/ -f "$DIR/slapd.conf"
    for _ in $(seq 50); do
        ldapwhoami -x -H ldap://127.0.0.1:389/ -D cn=admin,dc=micas,dc=test -w secret >/dev/null 2>&1 && exit 0
        sleep 0.2
    done
    echo "slapd did not answer on ldap://127.0.0.1:389/" >&2; exit 1 ;;
stop)
    [ -f "$DIR/slapd.pid" ] || exit 0
    PID=$(cat "$DIR/slapd.pid"); kill "$PID" 2>/dev/null || true
    while kill -0 "$PID" 2>/dev/null; do sleep 0.1; done
    rm -f "$DIR/slapd.pid" ;;
*) echo "usage: $0 start|stop DIR" >&2; exit 2 ;;
esac
