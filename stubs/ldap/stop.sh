#!/bin/sh
# Stops the Active Directory stand-in that start.sh started on PORT (default 3389), slapd and
# the pass-through in front of it, and removes their configuration and database folder.
#
#   stop.sh [PORT]
set -eu

PORT=${1:-3389}
RUN="${TMPDIR:-/tmp}/adfinder-ldap-$PORT"
PIDFILE="$RUN/slapd.pid"

# The pass-through in front of slapd (adproxy.py), if it runs from this folder.
if [ -f "$RUN/adproxy.pid" ]; then
    PID=$(cat "$RUN/adproxy.pid")
    if grep -q "$RUN/ldapi" "/proc/$PID/cmdline" 2>/dev/null; then
        kill "$PID" 2>/dev/null || true
    fi
fi

if [ ! -f "$PIDFILE" ]; then
    echo "ldap stand-in on port $PORT is not running"
    rm -rf "$RUN"
    exit 0
fi

PID=$(cat "$PIDFILE")
# Only a slapd started with this folder's configuration is ended.
if kill -0 "$PID" 2>/dev/null && grep -q "$RUN/slapd.conf" "/proc/$PID/cmdline" 2>/dev/null; then
    kill "$PID"
    i=0
    while kill -0 "$PID" 2>/dev/null && [ $i -lt 100 ]; do
        i=$((i + 1))
        sleep 0.1
    done
    if kill -0 "$PID" 2>/dev/null; then
        kill -9 "$PID" 2>/dev/null || true
    fi
    echo "ldap stand-in on port $PORT stopped"
else
    echo "ldap stand-in on port $PORT was not running"
fi
rm -rf "$RUN"
