#!/usr/bin/env bash
# Starts a MariaDB server of its own on 127.0.0.1:3306 (installing Debian's mariadb-server when
# mariadbd is missing), loads src/Database/POSInterface.sql into the database posinterface, runs
# the given command with POSINTERFACE_DB set to its connection string (by default: build and run all
# tests), then stops that server and removes its data folder.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mariadbd >/dev/null; then
  apt-get update -qq && apt-get install -y -qq mariadb-server >/dev/null
fi
data=$(mktemp -d)
cat > "$data/my.cnf" <<CNF
[mysqld]
user=root
datadir=$data/db
socket=$data/mysqld.sock
pid-file=$data/mysqld.pid
bind-address=127.0.0.1
port=3306
skip-name-resolve
lower_case_table_names=1
CNF
mariadb-install-db --defaults-file="$data/my.cnf" --auth-root-authentication-method=normal >"$data/install.log"
mariadbd --defaults-file="$data/my.cnf" 2>"$data/server.log" &
pid=$!
trap 'kill "$pid"; wait "$pid" || true; rm -rf "$data"' EXIT
for _ in $(seq 60); do
  mariadb-admin --socket="$data/mysqld.sock" -uroot ping >/dev/null 2>&1 && break
  sleep 1
done
mariadb --socket="$data/mysqld.sock" -uroot <<SQL
CREATE DATABASE posinterface;
CREATE USER 'pos'@'127.0.0.1' IDENTIFIED BY 'pos';
GRANT ALL ON posinterface.* TO 'pos'@'127.0.0.1';
SQL
mariadb --socket="$data/mysqld.sock" -uroot posinterface < src/Database/POSInterface.sql
export POSINTERFACE_DB="Server=127.0.0.1;Port=3306;Database=posinterface;Uid=pos;Pwd=pos;SslMode=None"
if [ $# -eq 0 ]; then
  dotnet test
else
  "$@"
fi
