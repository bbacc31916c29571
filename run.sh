#!/usr/bin/env bash
# ./run.sh test: builds everything, starts the services on a fresh database, runs the tests, stops.
# ./run.sh start: builds, starts the site and its services, serves http://127.0.0.1:8080/ until Ctrl-C.
set -eu
cd "$(dirname "$0")"
root=$PWD site=$PWD/WineDraw/src data=$PWD/.data/$1

build() {
    dotnet build -nologo -v q tests/WineDraw.Tests.vbproj
    dotnet build -nologo -v q WineDrawFoundation/example/FetchTeamsFtpExample.vbproj
}

stop() {
    kill $(jobs -p) 2>/dev/null || true
    wait 2>/dev/null || true
}

services() {
    mkdir -p "$data/nginx"
    local fresh=
    if [ ! -d "$data/db" ]; then
        mariadb-install-db --no-defaults --user=root --datadir="$data/db" --auth-root-authentication-method=normal >/dev/null
        fresh=1
    fi
    mariadbd --no-defaults --user=root --datadir="$data/db" --socket="$data/db.sock" --pid-file="$data/db.pid" \
        --port=3307 --bind-address=127.0.0.1 --skip-name-resolve --log-error="$data/db.log" --sql-mode=MSSQL \
        --old-mode=UTF8_IS_UTF8MB3,NO_NULL_COLLATION_IDS --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci &
    timeout 60 bash -c "until mariadb -S '$data/db.sock' -u root -e 'SELECT 1' >/dev/null 2>&1; do sleep 1; done"
    if [ -n "$fresh" ]; then
        mariadb -S "$data/db.sock" -u root <<SQL
CREATE USER 'winedraw'@'127.0.0.1' IDENTIFIED BY 'winedraw';
GRANT ALL ON *.* TO 'winedraw'@'127.0.0.1';
CREATE DATABASE WineDraw;
USE WineDraw;
SOURCE $root/WineDrawFoundation/data/Players.sql
SQL
    fi
    /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -d WineDrawFoundation/data >"$data/ftp.log" 2>&1 &
    /usr/bin/python3 -u -m smtpd -n -c DebuggingServer 127.0.0.1:2525 >"$data/mail.log" 2>&1 &
    PATH=$site/bin/roslyn:$PATH fastcgi-mono-server4 --applications=/:"$site" --socket=tcp:127.0.0.1:9000 >"$data/site.log" 2>&1 &
    cat >"$data/nginx.conf" <<NGINX
daemon off;
pid $data/nginx/pid;
error_log $data/nginx/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $data/nginx; fastcgi_temp_path $data/nginx;
    server {
        listen 127.0.0.1:8080;
        root $site;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param HTTP_HOST \$host:\$server_port;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
NGINX
    nginx -c "$data/nginx.conf" &
    timeout 300 bash -c "until curl -sf -o /dev/null http://127.0.0.1:8080/; do sleep 2; done"
}

build
trap stop EXIT
case $1 in
    test)
        rm -rf "$data"
        services
        SMTP_LOG=$data/mail.log dotnet test --no-build tests/WineDraw.Tests.vbproj ;;
    start)
        services
        echo "WineDraw is served on http://127.0.0.1:8080/ (Ctrl-C stops it)"
        wait ;;
esac
