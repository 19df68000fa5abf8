#!/usr/bin/env bash
# Local Firebird 3.0 server for the tests (Debian, run as root; no systemd needed).
#   .ci/firebird.sh start           install firebird3.0-server if missing, set the SYSDBA password, listen on
#                                   127.0.0.1 only, start, and create empty config and history databases
#   .ci/firebird.sh stop            stop the server (fbguard and firebird)
#   .ci/firebird.sh createdb PATH   create one empty database (UTF8, dialect 3) on the running server
# Settings (environment):
#   FIREBIRD_PASSWORD  SYSDBA password                    (default: masterkey)
#   FIREBIRD_PORT      TCP port on 127.0.0.1              (default: 3050)
#   FIREBIRD_DB_DIR    folder of the test databases       (default: /var/lib/firebird/3.0/data/simon-test)
#                      start recreates SIMONCONFIG.FDB and SIMONHISTORY.FDB there, empty.
set -euo pipefail
PW=${FIREBIRD_PASSWORD:-masterkey}
PORT=${FIREBIRD_PORT:-3050}
DIR=${FIREBIRD_DB_DIR:-/var/lib/firebird/3.0/data/simon-test}
CONF=/etc/firebird/3.0/firebird.conf
INIT=/etc/init.d/firebird3.0

sql() { ISC_USER=SYSDBA ISC_PASSWORD=$PW isql-fb -q -b; }   # SQL from stdin, stops on the first error

createdb() {
    [ -d "$(dirname "$1")" ] || install -d -o firebird -g firebird "$(dirname "$1")"
    echo "CREATE DATABASE '127.0.0.1/$PORT:$1' DEFAULT CHARACTER SET UTF8;" | sql
}

case "${1:-}" in
start)
    if ! dpkg -s firebird3.0-server >/dev/null 2>&1; then
        echo "firebird3.0-server shared/firebird/sysdba_password/first_install password $PW" | debconf-set-selections
        apt-get update -qq
        DEBIAN_FRONTEND=noninteractive apt-get install -y -qq firebird3.0-server >/dev/null
    fi
    "$INIT" stop >/dev/null
    sed -i -E '/^[[:space:]]*(RemoteBindAddress|RemoteServicePort)[[:space:]]*=/d' "$CONF"
    printf 'RemoteBindAddress = 127.0.0.1\nRemoteServicePort = %s\n' "$PORT" >> "$CONF"
    # server stopped: set the password in the security database directly (embedded, as user firebird)
    echo "ALTER USER SYSDBA PASSWORD '${PW//\'/\'\'}'; COMMIT;" | su -s /bin/sh firebird -c "isql-fb -q -b -user SYSDBA security.db"
    "$INIT" start >/dev/null
    for _ in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && break; sleep 0.1; done
    (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null || { echo "Firebird does not answer on 127.0.0.1:$PORT" >&2; exit 1; }
    [ -d "$DIR" ] || install -d -o firebird -g firebird "$DIR"
    for db in SIMONCONFIG SIMONHISTORY; do rm -f "$DIR/$db.FDB"; createdb "$DIR/$db.FDB"; done
    echo "Firebird on 127.0.0.1:$PORT, user SYSDBA"
    echo "config DB:  $DIR/SIMONCONFIG.FDB"
    echo "history DB: $DIR/SIMONHISTORY.FDB"
    ;;
stop)
    if [ -x "$INIT" ]; then "$INIT" stop >/dev/null; fi
    ;;
createdb)
    createdb "${2:?usage: $0 createdb PATH}"
    ;;
*)
    echo "usage: $0 start|stop|createdb PATH" >&2; exit 2
    ;;
esac
