#!/usr/bin/env bash
# Starts the directory stand-in (Debian's slapd) on this machine's loopback, on port
# DIRECTORY_PORT (3890 unless set), with a fresh copy of directory.ldif. Run folder: DIRECTORY_RUN.
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${DIRECTORY_PORT:-3890}
run=${DIRECTORY_RUN:-/tmp/agent-directory}
[ -f "$run/slapd.pid" ] && kill "$(cat "$run/slapd.pid")" 2>/dev/null && sleep 1
rm -rf "$run" && mkdir -p "$run/db"
sed -e "s|@HERE@|$here|g" -e "s|@RUN@|$run|g" "$here/slapd.conf" > "$run/slapd.conf"
slapadd -q -f "$run/slapd.conf" -l "$here/directory.ldif"
slapd -f "$run/slapd.conf" -h "ldap://127.0.0.1:$port/"
echo "Directory stand-in listening on ldap://127.0.0.1:$port/ (dc=corp,dc=test)"
