#!/usr/bin/env bash
# AgroNest on this machine: installs what is missing, builds, and starts PostgreSQL, the SQL Server
# stand-in (stubs/SqlServer), the mail server and the site (fastcgi-mono-server4 behind nginx).
#   bash scripts/run.sh test    runs the tests against a fresh database, then stops everything
#   bash scripts/run.sh start   serves the site for a person until Ctrl-C
set -euo pipefail
mode=${1:-start}
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/.run
pgbin=/usr/lib/postgresql/15/bin
pids=()

install() {
    local need=()
    for p in mono-complete mono-fastcgi-server4 nginx-light postgresql-15 python3-aiosmtpd; do
        dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
    done
    if [ ${#need[@]} -gt 0 ]; then
        apt-get update -q
        DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${need[@]}"
    fi
}

stop() {
    [ ${#pids[@]} -gt 0 ] && kill "${pids[@]}" 2>/dev/null || true
    [ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null || true
    [ -f "$pgdata/postmaster.pid" ] && runuser -u postgres -- "$pgbin/pg_ctl" -D "$pgdata" -m fast stop >/dev/null || true
}

start() {
    [ "$mode" = test ] && rm -rf "$run"
    mkdir -p "$run/nginx" "$run/log"
    # PostgreSQL runs as user postgres, which must reach its folder ($run/pg by default).
    runuser -u postgres -- test -x "$run" || pgdata=$(mktemp -d /tmp/agronest-pg.XXXXXX)
    mkdir -p "$pgdata" && chown postgres "$pgdata" && chmod 700 "$pgdata"
    [ -f "$pgdata/PG_VERSION" ] || runuser -u postgres -- "$pgbin/initdb" -D "$pgdata" -A trust -U postgres >/dev/null
    runuser -u postgres -- "$pgbin/pg_ctl" -D "$pgdata" -w -l "$pgdata/log" \
        -o "-h 127.0.0.1 -p 54329 -c unix_socket_directories=''" start >/dev/null

    dotnet "$root/stubs/SqlServer/bin/SqlServer.dll" 14330 "Host=127.0.0.1;Port=54329;Username=postgres;Database=postgres" \
        "$root/db/schema.sql" >"$run/log/sqlserver.log" 2>&1 &
    pids+=($!)
    /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$run/mail" >"$run/log/mail.log" 2>&1 &
    pids+=($!)
    PATH=$root/stubs:$PATH MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$root/src/" \
        /socket=tcp:127.0.0.1:9001 >"$run/log/site.log" 2>&1 &
    pids+=($!)
    nginx -p "$root/" -c scripts/nginx.conf -e .run/nginx-error.log
    # The first request compiles the pages; wait for it.
    for _ in $(seq 120); do
        curl -sf -o /dev/null http://127.0.0.1:8080/Login.aspx && return 0
        sleep 1
    done
    echo "the site did not answer; see $run/log" >&2
    return 1
}

install
dotnet build "$root/src/AgroNest.vbproj" -nologo -v q
dotnet build "$root/stubs/SqlServer/SqlServer.vbproj" -nologo -v q
pgdata=$run/pg
trap stop EXIT
start
if [ "$mode" = test ]; then
    status=0
    AGRONEST_URL=http://127.0.0.1:8080/ AGRONEST_MAIL=$run/mail dotnet test "$root/tests/AgroNest.Tests" -nologo \
        | tee "$run/log/test.log" || status=$?
    sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\).*/tests: \2 passed, \1 failed/p' "$run/log/test.log"
    exit $status
else
    echo "AgroNest: http://127.0.0.1:8080/Login.aspx  (mail lands in $run/mail/new; Ctrl-C stops)"
    wait
fi
