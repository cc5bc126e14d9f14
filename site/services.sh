#!/usr/bin/env bash
# The example site on loopback. "install" installs what is missing from Debian; "start" builds,
# loads the database with the example data (and any further .sql files given), starts the SQL
# Server stand-in, fastcgi-mono-server4 (serving the site at / and the web service stand-in
# at /ws) and nginx; "stop" stops them.
set -u
here=$(cd "$(dirname "$0")" && pwd)
top=$(dirname "$here")
run=/tmp/backend-site

install() {
    local need=""
    command -v mono >/dev/null && command -v mcs >/dev/null || need="$need mono-complete"
    command -v fastcgi-mono-server4 >/dev/null || need="$need mono-fastcgi-server4"
    command -v nginx >/dev/null || need="$need nginx"
    ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1 || need="$need postgresql"
    [ -z "$need" ] || { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need; }
}

wait_port() {
    for _ in $(seq 300); do (echo > "/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.1; done
    echo "nothing listens on 127.0.0.1:$1" >&2
    return 1
}

case "${1:-}" in
install) install ;;
start)
    shift
    install || exit 1
    (cd "$top" && dotnet build BackEnd.slnx -nologo -v q) || exit 1
    mkdir -p "$run"
    pg_lsclusters -h | head -n 1 | awk '{print $1, $2, $4}' > "$run/postgresql.before"
    bash "$top/Database/load.sh" "$here/example.sql" "$@" || exit 1
    dotnet "$top/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" > "$run/sqlserver.log" 2>&1 &
    echo $! > "$run/sqlserver.pid"
    MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$here",/ws:"$top/stubs/WsDataProvider" /socket=tcp:127.0.0.1:19000 > "$run/fastcgi.log" 2>&1 &
    echo $! > "$run/fastcgi.pid"
    nginx -p "$here/" -c nginx.conf || exit 1
    wait_port 14330 && wait_port 19000 && wait_port 18080 || exit 1
    echo "The example site is at http://localhost:18080/Default.html"
    ;;
stop)
    nginx -p "$here/" -c nginx.conf -s stop 2>/dev/null
    for p in fastcgi sqlserver; do [ -f "$run/$p.pid" ] && kill "$(cat "$run/$p.pid")" 2>/dev/null; rm -f "$run/$p.pid"; done
    if [ -f "$run/postgresql.before" ]; then
        read -r version name status < "$run/postgresql.before"
        [ "$status" = online ] || pg_ctlcluster "$version" "$name" stop
        rm -f "$run/postgresql.before"
    fi
    ;;
*) echo "usage: $0 install | start [more.sql ...] | stop" >&2; exit 2 ;;
esac
