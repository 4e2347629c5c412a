#!/usr/bin/env bash
# TxnFlow on this machine.
#   ./run.sh test [ARGS...]    build everything and run the tests (own database and server stand-in;
#                              ARGS go to dotnet test, TXNFLOW_TEST_PORT sets another port)
#   ./run.sh start [ARGS...]   start the program (--selftest, --minimized) with MariaDB and the stand-ins
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
settings="$root/001_TxnFlow/src/appsettings.json"

# setting Section.Key: a value of appsettings.json (which allows // comment lines)
setting() {
    python3 -c 'import json,re,sys; d=json.loads(re.sub(r"(?m)^\s*//.*$","",open(sys.argv[1],encoding="utf-8").read()))
for k in sys.argv[2].split("."): d=d[k]
print(d)' "$settings" "$1"
}

start_mariadb() {
    mariadb -uroot -e 'SELECT 1' >/dev/null 2>&1 && return
    service mariadb start >/dev/null 2>&1 || (mysqld_safe >/dev/null 2>&1 &)
    for _ in $(seq 60); do mariadb -uroot -e 'SELECT 1' >/dev/null 2>&1 && return; sleep 1; done
    echo "MariaDB did not start" >&2; exit 1
}

# ensure_database NAME [fresh]: NAME with schema.sql when missing (always anew with fresh), and the program's account
ensure_database() {
    local db=$1 user password
    start_mariadb
    [ "${2:-}" = fresh ] && mariadb -uroot -e "DROP DATABASE IF EXISTS \`$db\`"
    if [ -z "$(mariadb -uroot -N -e "SHOW DATABASES LIKE '$db'")" ]; then
        mariadb -uroot -e "CREATE DATABASE \`$db\` CHARACTER SET utf8mb4"
        mariadb -uroot "$db" < "$root/001_TxnFlow/src/Data/schema.sql"
    fi
    user=$(setting Database.User); password=$(setting Database.Password)
    for host in localhost 127.0.0.1; do
        mariadb -uroot -e "CREATE USER IF NOT EXISTS '$user'@'$host' IDENTIFIED BY '$password'; GRANT ALL ON \`$db\`.* TO '$user'@'$host'"
    done
}

# start_server URL: the server stand-in on URL's port, unless something already listens there
start_server() {
    local port=${1##*:}; port=${port%%/*}
    (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && return
    dotnet build -c Release -v q -nologo "$root/stubs/server" >/dev/null
    TXNFLOW_UPDATE_MANIFEST=${TXNFLOW_UPDATE_MANIFEST:-$root/stubs/server/update.json} \
        nohup dotnet "$root/stubs/server/bin/Release/net10.0/TxnFlowServer.dll" "$settings" >"$root/stubs/server/server-$port.log" 2>&1 &
    server_pid=$!
    for _ in $(seq 60); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && return; sleep 1; done
    cat "$root/stubs/server/server-$port.log" >&2; exit 1
}

# The print preview needs a printer: cups-pdf's PDF printer, when cups-pdf is installed
start_printer() {
    [ -e /usr/lib/cups/backend/cups-pdf ] || return 0
    if ! lpstat -r | grep -q 'scheduler is running'; then
        service cups start >/dev/null
        for _ in $(seq 20); do lpstat -r | grep -q 'scheduler is running' && break; sleep 0.5; done
    fi
    lpstat -v PDF >/dev/null 2>&1 || lpadmin -p PDF -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null
}

# The desktop stand-in (user32's SystemParametersInfo), which the build copies beside TxnFlow.exe
build_desktop() {
    mkdir -p "$root/stubs/desktop/bin"
    gcc -shared -fPIC -O2 -o "$root/stubs/desktop/bin/libuser32.so" "$root/stubs/desktop/user32.c"
}

case "${1:-}" in
test)
    shift
    # The tests get a database and a server of their own, so they never touch the program's data.
    port=${TXNFLOW_TEST_PORT:-8766}
    export TXNFLOW_DB_NAME=txn_progress_test${TXNFLOW_TEST_PORT:+_$port} TXNFLOW_WS_URL=ws://127.0.0.1:$port/
    export TXNFLOW_UPDATE_URL=http://127.0.0.1:$port/update.json TXNFLOW_OUTBOX="$root/stubs/server/outbox-test.txt"
    export TXNFLOW_WALLPAPER_RECORD="$root/stubs/desktop/wallpaper-test.txt"
    if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then echo "port $port is in use" >&2; exit 1; fi
    ensure_database "$TXNFLOW_DB_NAME" fresh
    rm -f "$TXNFLOW_OUTBOX" "$TXNFLOW_WALLPAPER_RECORD"
    start_server "$TXNFLOW_WS_URL"
    trap 'kill $server_pid 2>/dev/null' EXIT
    build_desktop
    # No shadow copies: the program's native stand-in is found beside TxnFlow.exe, as when it runs.
    dotnet test "$root/tests/TxnFlow.Tests" -nologo "$@" -- xUnit.ShadowCopy=false
    ;;
start)
    shift
    ensure_database "${TXNFLOW_DB_NAME:-$(setting Database.Name)}"
    export TXNFLOW_OUTBOX=${TXNFLOW_OUTBOX:-$root/outbox.txt}
    echo "Mail outbox: $TXNFLOW_OUTBOX"
    export TXNFLOW_WALLPAPER_RECORD=${TXNFLOW_WALLPAPER_RECORD:-$root/wallpaper.txt}
    echo "Desktop wallpaper record: $TXNFLOW_WALLPAPER_RECORD"
    start_server "${TXNFLOW_WS_URL:-$(setting Server.WebSocketUrl)}"
    start_printer
    build_desktop
    dotnet build -v q -nologo "$root/001_TxnFlow/src" >/dev/null
    cd "$root/001_TxnFlow/src/bin/Debug/net48"
    export FONTCONFIG_FILE=$root/stubs/fonts/fonts.conf
    if [ -n "${DISPLAY:-}" ] || [[ " $* " == *" --selftest "* ]]; then
        exec mono TxnFlow.exe "$@"
    fi
    exec xvfb-run -a -s "-screen 0 1280x800x24" mono TxnFlow.exe "$@"
    ;;
*)
    sed -n '2,4p' "$0"; exit 2
    ;;
esac
