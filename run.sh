#!/usr/bin/env bash
# Builds the page and starts on 127.0.0.1: MariaDB with db/schema.sql and db/settings.sql, the
# FTP server that the settings point at, and the page under Mono's FastCGI server behind nginx.
# "./run.sh" keeps them up until Ctrl+C; "./run.sh test" runs the tests, then stops them.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
tmp=$(mktemp -d) && chmod 755 "$tmp"  # nginx workers run as another user
pids=()
stop() { for pid in "${pids[@]}"; do kill "$pid" 2>/dev/null || true; done; wait; rm -rf "$tmp"; }
trap stop EXIT
trap 'exit 130' INT TERM
wait_port() { for _ in $(seq 240); do (echo >"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return; sleep 0.5; done; echo "port $1 did not open" >&2; exit 1; }

dotnet build "$root/src/App.vbproj" -nologo -v q

mkdir -p "$tmp/db" "$tmp/ftp/po"
mariadb-install-db --no-defaults --datadir="$tmp/db" --auth-root-authentication-method=normal >/dev/null
mariadbd --no-defaults --datadir="$tmp/db" --user=root --port=3307 --bind-address=127.0.0.1 --socket="$tmp/db.sock" >"$tmp/db.log" 2>&1 &
pids+=($!)
wait_port 3307
sql() { mariadb --no-defaults --socket="$tmp/db.sock" -uroot "$@"; }
sql -e "CREATE DATABASE edi; CREATE USER 'edi'@'localhost' IDENTIFIED BY 'edi'; CREATE USER 'edi'@'%' IDENTIFIED BY 'edi';
        GRANT ALL ON edi.* TO 'edi'@'localhost'; GRANT ALL ON edi.* TO 'edi'@'%';"
sql edi <"$root/db/schema.sql"
sql edi <"$root/db/settings.sql"

/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u edi -P edi-ftp -d "$tmp/ftp" -w >"$tmp/ftp.log" 2>&1 &
pids+=($!)
PATH="$root/stubs:$PATH" fastcgi-mono-server4 --applications="/:$root/src" --socket=tcp:127.0.0.1:9001 >"$tmp/mono.log" 2>&1 &
pids+=($!)
sed -e "s|@TMP@|$tmp|g" -e "s|@SRC@|$root/src|g" "$root/nginx.conf" >"$tmp/nginx.conf"
nginx -p "$tmp" -c "$tmp/nginx.conf" -e "$tmp/error.log" &
pids+=($!)
wait_port 2121; wait_port 9001; wait_port 8080

if [ "${1:-}" = test ]; then
  EDI_URL=http://127.0.0.1:8080/ EDI_FTP_ROOT="$tmp/ftp" EDI_SRC="$root/src" \
    dotnet test "$root/tests" -nologo
else
  echo "EDI page: http://127.0.0.1:8080/EDI.aspx (Ctrl+C stops it)"
  wait
fi
